/*
 * Runs a USB driver setup program that ships next to this assembly, picking the executable by
 * processor architecture. The architecture comes from GetProcessorArchitecture, which reads the
 * PROCESSOR_ARCHITECTURE and PROCESSOR_ARCHITEW6432 environment variables and maps them into the
 * private enum. StartInstall builds the path under the USBDriver subfolder, starts the program and
 * blocks until it exits. Problems are reported to the user in message boxes, not thrown, so the
 * calling installer carries on afterwards.
 */
using System;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using Microsoft.VisualBasic;
using System.Threading;
using System.Reflection;

namespace SetupCustomAction
{
    public class DriverInstall
    {
        /// <summary>
        /// Separates native 64-bit, native 32-bit and 32-bit processes on a 64-bit host
        /// (x86onAMD64, x86onIA64, x86onUndefined), because an installer running as a 32-bit
        /// process still needs the driver that matches the operating system.
        /// </summary>
        private enum ProcessorArchitecture : int
        {
            Undefined = 0,
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1707:IdentifiersShouldNotContainUnderscores")]
            AMD64 = 1,
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1707:IdentifiersShouldNotContainUnderscores")]
            x86 = 2,
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1707:IdentifiersShouldNotContainUnderscores")]
            x86onAMD64 = 3,
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1707:IdentifiersShouldNotContainUnderscores")]
            x86onIA64 = 4,
            [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1707:IdentifiersShouldNotContainUnderscores")]
            x86onUndefined = 5
        }

        public static void StartInstall(InstallContext context)
        {
            Assembly assembly = Assembly.GetAssembly(typeof(DriverInstall));
            // setupPath starts as the folder that holds this assembly, so the driver files are
            // looked up relative to the installed custom action and not the working directory.
            string setupPath = Path.GetDirectoryName(assembly.Location);
            if (Directory.Exists(setupPath))
            {
                setupPath = Path.Combine(setupPath, "USBDriver");

                // A 64-bit AMD64 system gets SetupDriver64.exe whether or not this process is
                // itself 32-bit. For example, a 32-bit installer on x64 reports x86onAMD64 and
                // still gets the 64-bit driver.
                if (DriverInstall.GetProcessorArchitecture() == ProcessorArchitecture.AMD64 ||
                    DriverInstall.GetProcessorArchitecture() == ProcessorArchitecture.x86onAMD64)
                {
                    setupPath = Path.Combine(setupPath, "SetupDriver64.exe");
                }
                else if (DriverInstall.GetProcessorArchitecture() == ProcessorArchitecture.x86)
                {
                    setupPath = Path.Combine(setupPath, "SetupDriver.exe");
                }
                else
                {
                    // Every other value, including x86onIA64, x86onUndefined and Undefined, only
                    // shows this message, and no executable name is added to the path.
                    Interaction.MsgBox(string.Format("Unknown System: {0}; Driver cannot be installed.", DriverInstall.GetProcessorArchitecture()), MsgBoxStyle.OkOnly, null);
                }

                if (File.Exists(setupPath))
                {
                    // The switches are passed through verbatim. The loop polls HasExited every 500
                    // ms, so the install step waits here until the driver setup ends.
                    Process process = System.Diagnostics.Process.Start(setupPath, "/LM /SE /SW");
                    while (!process.HasExited)
                    {
                        Thread.Sleep(500);
                    }
                }
                else
                {
                    Interaction.MsgBox("Path " + setupPath + " doesnot exist; Driver cannot be installed.", MsgBoxStyle.OkOnly, null);
                }

            }
            else
            {
                Interaction.MsgBox("Path " + setupPath + " doesnot exist; Driver cannot be installed.", MsgBoxStyle.OkOnly, null);
            }
        }

        /// <summary>
        /// Comparisons use vbBinaryCompare, so they are case-sensitive: "amd64" matches nothing and
        /// yields Undefined. An unset PROCESSOR_ARCHITECTURE also ends in Undefined. For example,
        /// PROCESSOR_ARCHITECTURE=x86 with PROCESSOR_ARCHITEW6432=AMD64 returns x86onAMD64.
        /// </summary>
        private static ProcessorArchitecture GetProcessorArchitecture()
        {
            if (Strings.StrComp(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE"), "AMD64", Constants.vbBinaryCompare) == 0)
            {
                return ProcessorArchitecture.AMD64;
            }
            else if (Strings.StrComp(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE"), "x86", Constants.vbBinaryCompare) == 0)
            {
                // PROCESSOR_ARCHITEW6432 is set only for a 32-bit process on 64-bit Windows, so
                // its absence means a genuinely 32-bit system.
                if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432")))
                {
                    return ProcessorArchitecture.x86;
                }
                else if (Strings.StrComp(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"), "AMD64", Constants.vbBinaryCompare) == 0)
                {
                    return ProcessorArchitecture.x86onAMD64;
                }
                else if (Strings.StrComp(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"), "IA64", Constants.vbBinaryCompare) == 0)
                {
                    return ProcessorArchitecture.x86onIA64;
                }
                else
                {
                    // Any other value of PROCESSOR_ARCHITEW6432 lands here.
                    return ProcessorArchitecture.x86onUndefined;
                }
            }
            else
            {
                return ProcessorArchitecture.Undefined;
            }
        }
    }
}
