/*
 * Carries the paths that the install steps share: the installer's own folder, the target
 * directory, and per-special-folder overrides. Every field starts null until the caller fills it.
 */
using System;
using System.Collections.Generic;
using SetupCustomAction.MSjogren.Samples.ShellLink;
using System.Configuration.Install;
using System.Security;

namespace SetupCustomAction
{
    public class Folders
    {
        public string InstallerDirectory = null;
        public string TargetDirectory = null;
        public System.Collections.Generic.Dictionary<System.Environment.SpecialFolder, string> SpecialFolders = null;
    }
}
