// Example stand-in for the Windows Installer host that runs the custom action assembly:
// InstallHost <assembly> [/Key=value ...]. It loads the assembly, gives each [RunInstaller(true)]
// Installer an InstallContext with the parameters an installer passes (e.g. /SourceDir=,
// /TargetDir=, /DesktopFolder=) and calls Install then Commit, or Rollback when a step fails.
// Message boxes the custom actions show are closed after a few seconds, as a user pressing OK,
// so the host also runs unattended under xvfb-run.
using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace InstallHost
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            Timer closer = new Timer { Interval = 3000 };
            closer.Tick += (s, e) => { foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.Close(); };
            closer.Start();
            Assembly assembly = Assembly.LoadFrom(args[0]);
            foreach (Type type in assembly.GetTypes().Where(t => typeof(Installer).IsAssignableFrom(t) &&
                t.GetCustomAttributes(typeof(RunInstallerAttribute), false).Cast<RunInstallerAttribute>().Any(a => a.RunInstaller)))
            {
                Installer installer = (Installer)Activator.CreateInstance(type);
                installer.Context = new InstallContext();
                // Mono's InstallContext leaves its parameters empty, so they are parsed here.
                foreach (string arg in args.Skip(1))
                {
                    string[] pair = arg.TrimStart('/', '-').Split(new[] { '=' }, 2);
                    installer.Context.Parameters[pair[0]] = pair.Length > 1 ? pair[1] : "";
                }
                IDictionary state = new Hashtable();
                try
                {
                    installer.Install(state);
                    installer.Commit(state);
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine(ex);
                    installer.Rollback(state);
                    return 1;
                }
            }
            return 0;
        }
    }
}
