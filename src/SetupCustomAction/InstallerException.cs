using System;
using System.Configuration.Install;

namespace SetupCustomAction
{
    /// <summary>
    /// Reports a failed custom action step to the installer, which then rolls the setup back.
    /// </summary>
    [Serializable]
    public class InstallerException : InstallException
    {
        public InstallerException(string message) : base(message) { }
    }
}
