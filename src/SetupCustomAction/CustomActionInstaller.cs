using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;

namespace SetupCustomAction
{
    /// <summary>
    /// The custom action the installer runs: sets up the USB driver, then installs the additional
    /// content. The installer passes its own folder as /SourceDir=, the program folder as
    /// /TargetDir= and the folder overrides read by InstallAdditionalContent.CreateSpecialFolder.
    /// </summary>
    [RunInstaller(true)]
    public class CustomActionInstaller : Installer
    {
        public override void Install(IDictionary stateSaver)
        {
            base.Install(stateSaver);
            DriverInstall.StartInstall(Context);
            Folders folders = new Folders();
            folders.InstallerDirectory = Context.Parameters["SourceDir"];
            folders.TargetDirectory = Context.Parameters["TargetDir"];
            folders.SpecialFolders = InstallAdditionalContent.CreateSpecialFolder(Context);
            new InstallAdditionalContent().StartInstall(Context, folders);
        }
    }
}
