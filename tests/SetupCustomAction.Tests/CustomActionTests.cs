/*
 * Drives CustomActionInstaller through Install and Commit, with Rollback on failure, against
 * directories built under a fresh temporary root. It then checks the copied files, the shortcut
 * and the error messages that result. The driver theory compiles a small executable that records
 * its own arguments and places it, plus a copy under the 64-bit name, in the USBDriver folder
 * beside the DriverInstall assembly. For each processor-architecture setting it checks which of
 * the two DriverInstall.StartInstall starts.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.CSharp;
using Xunit;

namespace SetupCustomAction.Tests
{
    /// <summary>
    /// The custom actions run as the example installer host runs them. Message boxes of the driver
    /// step are answered by a timer on the calling thread, as a user would press OK.
    /// </summary>
    public class CustomActionTests
    {
        private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;

        private static void WithCloser(Action action)
        {
            // A Windows Forms timer ticks on this thread only while a message loop runs, and a
            // modal message box supplies one. Every 200 ms it closes all open forms.
            var closer = new Timer { Interval = 200 };
            closer.Tick += (s, e) => { foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.Close(); };
            closer.Start();
            // Disposed in finally so no timer keeps closing forms once the action ends.
            try { action(); } finally { closer.Dispose(); }
        }

        private static void Install(params string[] parameters)
        {
            var installer = new CustomActionInstaller { Context = new InstallContext() };
            foreach (string p in parameters) installer.Context.Parameters[p.Split('=')[0]] = p.Split('=')[1];
            var state = new Hashtable();
            WithCloser(() =>
            {
                // Rollback runs before the exception is rethrown, so the test still sees the
                // original failure.
                try { installer.Install(state); installer.Commit(state); }
                catch { installer.Rollback(state); throw; }
            });
        }

        private string Dir(string name, string file = null)
        {
            string d = Directory.CreateDirectory(Path.Combine(dir, name)).FullName;
            // The text of a.txt marks which copy left it: "new" from src, "old" from an earlier
            // install.
            if (file != null) File.WriteAllText(Path.Combine(d, "a.txt"), file);
            return d;
        }

        private static string Copy(string source, string target, bool overwrite, bool createDirectory)
        {
            // The booleans format as True or False, the spelling that the overwrite failure
            // message repeats.
            return string.Format("<CopyFiles sourcePath='{0}' searchPattern='*.txt' overwriteExistingFiles='{2}' createDirectory='{3}'>" +
                "<Target><VerySpecialFolder>TargetDirectory</VerySpecialFolder><PathElement>{1}</PathElement></Target></CopyFiles>",
                source, target, overwrite, createDirectory);
        }

        [Fact]
        public void InstallCopiesFilesAndCreatesShortcutAndReportsFailures()
        {
            string source = Dir("src", "new"), target = Dir("t"), desktop = Dir("desk");
            File.WriteAllText(Path.Combine(source, "app.ico"), "");
            Dir("t/old", "old");
            Dir("t/keep", "old");
            // Five copies: into new with a created directory, over old with overwrite, into keep
            // without it, into a missing folder without creating it, and from a source that does
            // not exist.
            File.WriteAllText(Path.Combine(Dir("AdditionalData"), "InstallDirective.xml"),
                "<Directive xmlns='http://xml.obdedex.de/installer'>" +
                Copy("src", "new", false, true) + Copy("src", "old", true, false) + Copy("src", "keep", false, false) +
                Copy("src", "missing", true, false) + Copy("nosuch", "new", true, true) +
                "<CreateShortcut description='A'><Source><VerySpecialFolder>TargetDirectory</VerySpecialFolder><PathElement>new/a.txt</PathElement></Source>" +
                "<Target><SpecialFolder>DesktopDirectory</SpecialFolder><PathElement>a.lnk</PathElement></Target>" +
                "<IconPath><PathElement>" + source + "/app.ico</PathElement></IconPath></CreateShortcut></Directive>");

            // The failures are gathered into one InstallerException rather than stopping at the
            // first. Three messages appear, and the shortcut directive after them still runs.
            var ex = Assert.Throws<InstallerException>(() => Install("SourceDir=" + dir, "TargetDir=" + target, "DesktopFolder=" + desktop));

            Assert.Equal("new", File.ReadAllText(Path.Combine(target, "new/a.txt")));
            Assert.Equal("new", File.ReadAllText(Path.Combine(target, "old/a.txt")));
            // keep was not overwritten, and that refusal is reported among the failures.
            Assert.Equal("old", File.ReadAllText(Path.Combine(target, "keep/a.txt")));
            Assert.Contains("with overwrite set to False", ex.Message);
            Assert.False(Directory.Exists(Path.Combine(target, "missing")));
            Assert.Contains("Destination path doesnot exist.", ex.Message);
            Assert.Contains("Source path doesnot exist.", ex.Message);
            Assert.True(File.Exists(Path.Combine(desktop, "a.lnk")));
        }

        [Fact]
        public void InstallNeedsTheInstallerFolderAndItsDirective()
        {
            // SourceDir is set here, but no AdditionalData/InstallDirective.xml exists under it.
            // Without SourceDir, the next line fails earlier and names installerDirectory.
            Assert.Throws<DEBUGFileNotFoundException>(() => Install("SourceDir=" + dir, "TargetDir=" + dir));
            Assert.Equal("installerDirectory", Assert.Throws<ArgumentNullException>(() => Install("TargetDir=" + dir)).ParamName);
        }

        [Theory]
        [InlineData("x86", null, "SetupDriver.exe")]
        [InlineData("AMD64", null, "SetupDriver64.exe")]
        [InlineData("x86", "AMD64", "SetupDriver64.exe")]
        public void DriverSetupMatchingTheProcessorIsStarted(string architecture, string wow64, string setup)
        {
            string usb = Path.Combine(Path.GetDirectoryName(typeof(DriverInstall).Assembly.Location), "USBDriver");
            // Deleted first so that record files from an earlier case cannot remain.
            if (Directory.Exists(usb)) Directory.Delete(usb, true);
            string exe = Path.Combine(Directory.CreateDirectory(usb).FullName, "SetupDriver.exe");
            var compiled = new CSharpCodeProvider().CompileAssemblyFromSource(new CompilerParameters { GenerateExecutable = true, OutputAssembly = exe },
                "class P { static void Main(string[] a) { System.IO.File.WriteAllText(typeof(P).Assembly.Location + \".txt\", string.Join(\" \", a)); } }");
            Assert.False(compiled.Errors.HasErrors);
            // The copy runs the same code, so each executable writes a file named after itself
            // plus .txt.
            File.Copy(exe, Path.Combine(usb, "SetupDriver64.exe"));
            Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", architecture);
            // In the third case x86 comes with a PROCESSOR_ARCHITEW6432 of AMD64, and the 64-bit
            // setup is still expected.
            Environment.SetEnvironmentVariable("PROCESSOR_ARCHITEW6432", wow64);

            WithCloser(() => DriverInstall.StartInstall(new InstallContext()));

            // Exactly one record file: only the setup matching the processor ran, and it got these
            // switches.
            Assert.Equal(new[] { setup + ".txt" }, Directory.GetFiles(usb, "*.txt").Select(Path.GetFileName));
            Assert.Equal("/LM /SE /SW", File.ReadAllText(Path.Combine(usb, setup + ".txt")));
        }
    }
}
