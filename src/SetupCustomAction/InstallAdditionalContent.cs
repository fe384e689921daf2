/*
 * Carries out the directives in InstallDirective.xml, copying files and creating shell shortcuts
 * after the main install. StartInstall loads the XML, then runs every CopyFiles element and after
 * that every CreateShortcut element. Paths in those elements are built by
 * ConvertConfigComplexPathToPath from an optional SpecialFolder or VerySpecialFolder part plus an
 * optional PathElement, resolved against the Folders object. A failing directive adds its message
 * to a shared StringBuilder so the rest still run, and after both passes any collected text
 * becomes one InstallerException. CreateSpecialFolder builds the override dictionary that
 * Folders.SpecialFolders expects.
 */
using System;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using SetupCustomAction.MSjogren.Samples.ShellLink.VB;
using SetupCustomAction.My;
using Microsoft.VisualBasic;

namespace SetupCustomAction
{
    public class InstallAdditionalContent
    {
        /// <summary>
        /// This name is looked up first in the installer directory and then in its AdditionalData
        /// subfolder.
        /// </summary>
        private const string InstallDirectiveName = "InstallDirective.xml";
        public InstallAdditionalContent()
        {
        }

        public void StartInstall(InstallContext context, Folders Folders)
        {
            if (string.IsNullOrEmpty(Folders.InstallerDirectory))
            {
                throw new ArgumentNullException("installerDirectory", "The location of the MSI file was not set.");
            }
            StringBuilder errorMessage = new StringBuilder();
            // Failures while loading the configuration, such as a missing file or malformed XML,
            // are not collected; they propagate straight to the caller.
            XElement config = GetConfiguration(Folders.InstallerDirectory);
            // Copying runs before shortcut creation, so a shortcut may point at a file that an
            // earlier CopyFiles directive just put in place.
            CopyFiles(Folders, config, errorMessage);
            CreateShortcuts(Folders, config, errorMessage);
            if (errorMessage.Length > 0)
            {
                throw new InstallerException("An error occoured while processing files: " + errorMessage.ToString());
            }
        }
        #region private mehtods
        private void CopyFiles(Folders Folders, XElement config, StringBuilder errorMessage)
        {
            bool createDir;
            string destPath;
            bool overwriteFile;
            string searchPattern;
            string sourcePath;
            // Directive elements live in the installer namespace, but their attributes are
            // unqualified. The XName is computed when the query is built, so switching ns to the
            // empty namespace on the next line only affects the attribute lookups.
            XNamespace ns = XNamespace.Get("http://xml.obdedex.de/installer");
            var elements = from el in config.Elements(ns.GetName("CopyFiles")) select el;
            ns = XNamespace.Get("");
            foreach (XElement element in elements)
            {
                try
                {
                    // sourcePath is relative to the installer directory. A missing attribute casts
                    // to null, Path.Combine then throws, and the error is recorded for this
                    // directive only.
                    sourcePath = Path.Combine(Folders.InstallerDirectory, (string)element.Attribute(ns.GetName("sourcePath")));
                    searchPattern = (string)element.Attribute(ns.GetName("searchPattern"));
                    XNamespace ns2 = XNamespace.Get("http://xml.obdedex.de/installer");
                    // Only the first Target child is used. Without one, null is passed on and the
                    // conversion fails; that failure is recorded like any other error.
                    destPath = ConvertConfigComplexPathToPath((from el in element.Elements(ns2.GetName("Target")) select el).ElementAtOrDefault(0), Folders);
                    // bool.Parse accepts "true" or "false" in any letter case. Any other text or a
                    // missing attribute throws, and this directive is skipped.
                    overwriteFile = bool.Parse((string)element.Attribute(ns.GetName("overwriteExistingFiles")));
                    createDir = bool.Parse((string)element.Attribute(ns.GetName("createDirectory")));
                    this.CopyTheFiles(sourcePath, searchPattern, destPath, overwriteFile, createDir);
                }
                catch (Exception ex)
                {
                    // Only the message is kept; the exception type and stack are dropped from the
                    // final report.
                    errorMessage.AppendLine(ex.Message);
                }
            }
        }

        private void CreateShortcuts(Folders Folders, XElement config, StringBuilder errorMessage)
        {
            string iconPath;
            string sourcePath;
            string targetPath, description;
            XNamespace ns = XNamespace.Get("http://xml.obdedex.de/installer");
            var elements = from el in config.Elements(ns.GetName("CreateShortcut")) select el;
            foreach (XElement element in elements)
            {
                try
                {
                    // Source, Target and IconPath are all required and are resolved the same way;
                    // Target is the path of the shortcut file itself.
                    sourcePath = ConvertConfigComplexPathToPath((from el in element.Elements(ns.GetName("Source")) select el).ElementAtOrDefault(0), Folders);
                    targetPath = ConvertConfigComplexPathToPath((from el in element.Elements(ns.GetName("Target")) select el).ElementAtOrDefault(0), Folders);
                    iconPath = ConvertConfigComplexPathToPath((from el in element.Elements(ns.GetName("IconPath")) select el).ElementAtOrDefault(0), Folders);
                    XNamespace ns3 = XNamespace.Get("");
                    // description is optional and stays null when the attribute is absent.
                    description = (string)element.Attribute(ns3.GetName("description"));
                    this.CreateShortcut(sourcePath, targetPath, iconPath, description);
                }
                catch (Exception ex)
                {
                    errorMessage.AppendLine(ex.Message);
                }
            }
        }

        private XElement GetConfiguration(string installerDirectory)
        {
            XElement config;
            string installDirectiveName = Path.Combine(installerDirectory, InstallDirectiveName);
            if (!File.Exists(installDirectiveName))
            {
                installDirectiveName = Path.Combine(installerDirectory, Path.Combine("AdditionalData", InstallDirectiveName));
            }
            if (!File.Exists(installDirectiveName))
            {
                throw new DEBUGFileNotFoundException("No config file found.");
            }
            StreamReader reader = new StreamReader(installDirectiveName);
            XmlReaderSettings settings = new XmlReaderSettings();
            // DTDs are parsed, but with no XmlResolver no external DTD or entity is fetched.
            settings.DtdProcessing = DtdProcessing.Parse;
            settings.XmlResolver = null;
            config = XElement.Load(XmlReader.Create(reader, settings));
            return config;
        }
        /// <summary>
        /// Converts the xml structure <example>
        /// <![CDATA[
        /// <Directory>
        ///   <SpecialFolder>StartMenu</SpecialFolder>
        ///   <PathElement>Programs</PathElement>
        /// </Directory>]]>
        /// </example> into a valid path using the given folders.
        /// </summary>
        private string ConvertConfigComplexPathToPath(XElement configTargetXml, Folders folders)
        {
            string path = "";

            // A SpecialFolder part takes priority, and both checks throw if SpecialFolder and
            // VerySpecialFolder appear together. For example, VerySpecialFolder TargetDirectory
            // with TargetDirectory "D:\Prog" and PathElement "bin" gives "D:\Prog\bin".
            if(this.HasSpecialFolderPartOfPath(configTargetXml))
            {
                path = this.GetSpecialFolderPartOfPath(configTargetXml, folders);
            }
            else if(this.HasVerySpecialFolderPartOfPath(configTargetXml))
            {
                path = this.GetVerySpecialFolderPartOfPath(configTargetXml, folders);
            }

            path = this.GetCustomPartOfPath(path, configTargetXml, folders);

            // An element with no usable child, for example only empty values, ends here, as does a
            // PathElement alone whose text is blank.
            if (string.IsNullOrEmpty(path))
            {
                throw new FileNotFoundException("There is no file as target given.");
            }


            return path;
        }

        private bool HasVerySpecialFolderPartOfPath(XElement configTargetXml)
        {
            XNamespace ns = XNamespace.Get("http://xml.obdedex.de/installer");
            XName veryNames = ns.GetName("VerySpecialFolder");
            XName specialNames = ns.GetName("SpecialFolder");

            // Only exactly one element counts. Two VerySpecialFolder children make this return
            // false, so they are ignored and not rejected.
            if (configTargetXml.Elements(veryNames).Count() == 1 && configTargetXml.Elements(specialNames).Count() == 1)
            {
                throw new InstallerException("The syntax of the config file is corrupt. 'SpecialFolder' and 'VerySpecialFolder' exist in the same scope.");
            }
            else if (configTargetXml.Elements(veryNames).Count() == 1)
            {
                return true;
            }

            return false;
        }

        private bool HasSpecialFolderPartOfPath(XElement configTargetXml)
        {
            XNamespace ns = XNamespace.Get("http://xml.obdedex.de/installer");
            XName veryNames = ns.GetName("VerySpecialFolder");
            XName specialNames = ns.GetName("SpecialFolder");

            if (configTargetXml.Elements(veryNames).Count() == 1 && configTargetXml.Elements(specialNames).Count() == 1)
            {
                throw new InstallerException("The syntax of the config file is corrupt. 'SpecialFolder' and 'VerySpecialFolder' exist in the same scope.");
            }
            else if (configTargetXml.Elements(specialNames).Count() == 1)
            {
                return true;
            }

            return false;
        }

        private string GetVerySpecialFolderPartOfPath(XElement configTargetXml, Folders folders)
        {
            string veryNameValue;
            string path = "";
            XNamespace ns = XNamespace.Get("http://xml.obdedex.de/installer");
            XName veryNames = ns.GetName("VerySpecialFolder");


            if (configTargetXml.Elements(veryNames).Count() == 1)
            {
                veryNameValue = (from el in configTargetXml.Elements(veryNames) select el).ElementAtOrDefault(0).Value;
                // TargetDirectory is the only supported keyword; anything else, including a
                // different letter case, throws.
                switch (veryNameValue)
                {
                    case "TargetDirectory":
                        path = folders.TargetDirectory;
                        break;
                    default:
                        throw new InstallerException(string.Format("The keyword {0} for 'VerySpecialFolder' is not supported!", veryNameValue));
                }
            }

            // A null TargetDirectory is returned unchanged, and the caller then relies on
            // PathElement alone.
            if (!string.IsNullOrEmpty(path))
            {
                path = path.Trim();
            }

            return path;
        }

        private string GetSpecialFolderPartOfPath(XElement configTargetXml, Folders folders)
        {
            XNamespace ns = XNamespace.Get("http://xml.obdedex.de/installer");
            XName specialNames = ns.GetName("SpecialFolder");
            string path = "";
            if (configTargetXml.Elements(specialNames).Count() == 1)
            {
                try
                {
                    // Enum.Parse is case-sensitive here, and an unknown name throws
                    // ArgumentException, which this catch does not handle, so it reaches the
                    // directive's own error handling. An override that is null or empty falls back
                    // to the system folder. For example, StartMenu with no StartMenuFolder
                    // parameter uses Environment.GetFolderPath(StartMenu).
                    Environment.SpecialFolder specialFolder = (Environment.SpecialFolder)Enum.Parse(typeof(Environment.SpecialFolder), (from el in configTargetXml.Elements(specialNames) select el).ElementAtOrDefault(0).Value);
                    if (folders.SpecialFolders.ContainsKey(specialFolder))
                    {
                        path = folders.SpecialFolders[specialFolder];
                    }
                    if (string.IsNullOrEmpty(path))
                    {
                        path = Environment.GetFolderPath(specialFolder);
                    }
                }
                catch (KeyNotFoundException)
                {
                    throw new InstallerException(string.Format("The value {0} was not found in 'SpecialFolder'. ", (from el in configTargetXml.Elements(specialNames) select el).ElementAtOrDefault(0).Value));
                }
            }
            if (!string.IsNullOrEmpty(path))
            {
                path = path.Trim();
            }
            return path;
        }

        private string GetCustomPartOfPath(string path, XElement configTargetXml, Folders folders)
        {
            XNamespace ns = XNamespace.Get("http://xml.obdedex.de/installer");
            XName pathNames = ns.GetName("PathElement");
            // Exactly one PathElement is used and is trimmed. With no folder part it becomes the
            // whole path; otherwise it is appended with Path.Combine, where a rooted PathElement
            // replaces the folder part entirely.
            if (configTargetXml.Elements(pathNames).Count() == 1)
            {
                if (string.IsNullOrEmpty(path))
                {

                    path = (from el in configTargetXml.Elements(pathNames) select el).ElementAtOrDefault(0).Value.Trim();
                }
                else
                {
                    path = Path.Combine(path, (from el in configTargetXml.Elements(pathNames) select el).ElementAtOrDefault(0).Value.Trim());
                }
            }
            return path;
        }

        private void CopyTheFiles(string sourcePath, string searchPattern, string destinationPath, bool overwriteFile, bool createDirectorys)
        {
            // The source folder must exist. A missing destination is created only when
            // createDirectorys is true; otherwise the directive fails before any file is copied.
            if (!Directory.Exists(sourcePath))
            {
                throw new FileNotFoundException("Source path doesnot exist.", sourcePath);
            }
            else if (!Directory.Exists(destinationPath))
            {
                if (createDirectorys)
                {
                    Directory.CreateDirectory(destinationPath);
                }
                else
                {
                    throw new FileNotFoundException("Destination path doesnot exist.", destinationPath);
                }
            }
            // GetFiles matches only the top level of sourcePath, not subfolders. Each file keeps
            // its name in the destination. Every file is attempted, and all per-file failures are
            // then thrown together as one IOException.
            string[] files = Directory.GetFiles(sourcePath, searchPattern); StringBuilder errorMessage = new StringBuilder();
            foreach (string file in files)
            {
                try
                {
                    File.Copy(file, Path.Combine(destinationPath, Path.GetFileName(file)), overwriteFile);
                }
                catch (Exception ex)
                {
                    errorMessage.AppendLine(string.Format("Exception occoured while copying {0} to {1} (with overwrite set to {2}): {3}", file, destinationPath, overwriteFile, ex.ToString()));
                }
            }
            if (errorMessage.Length > 0)
            {
                throw new System.IO.IOException(errorMessage.ToString());
            }
        }

        private void CreateShortcut(string sourceFileOrDirectory, string targetShortcut, string iconPath, string description)
        {
            try
            {
                // Checks run in this order: the source exists as a file or folder, the icon file
                // exists, and its extension is exactly ".ico". The comparison is binary, so
                // "app.ICO" is rejected.
                if (!File.Exists(sourceFileOrDirectory) && !Directory.Exists(sourceFileOrDirectory))
                {
                    throw new FileNotFoundException("Source file or source directory not found.", sourceFileOrDirectory);
                }
                else if (!File.Exists(iconPath))
                {
                    throw new FileNotFoundException("Icon file not found.", iconPath);
                }
                else if (Strings.StrComp(Path.GetExtension(iconPath), ".ico", Constants.vbBinaryCompare) != 0)
                {
                    throw new InstallerException(string.Format("Icon has wrong extension ({0}); only *.ico is allowed!", Path.GetExtension(iconPath)));
                }
                ShellShortcut newSc = new ShellShortcut(targetShortcut);
                newSc.Path = sourceFileOrDirectory;
                newSc.IconPath = iconPath;
                // Index 0 selects the first icon in the .ico file.
                newSc.IconIndex = 0;
                newSc.Description = description;
                // The working directory is the parent of the source, so for a folder source it is
                // the folder that contains it.
                newSc.WorkingDirectory = Path.GetDirectoryName(sourceFileOrDirectory);
                newSc.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal;
                newSc.Save();
                newSc = null;
            }
            catch (Exception ex)
            {
                // Every failure, including the validation exceptions above, is wrapped in an
                // IOException that keeps the original as its inner exception.
                throw new IOException(string.Format("Exception occoured while creating shortcut {0} to {1}: {2}", sourceFileOrDirectory, targetShortcut, ex.ToString()), ex);
            }
        }

        /// <summary>
        /// Maps six special folders to installer context parameters, with Desktop and
        /// DesktopDirectory both reading DesktopFolder. A parameter that is not supplied gives a
        /// null entry, which GetSpecialFolderPartOfPath treats as no override. Folders missing from
        /// the dictionary also use the system location.
        /// </summary>
        public static Dictionary<Environment.SpecialFolder, string> CreateSpecialFolder(InstallContext context)
        {
            Dictionary<Environment.SpecialFolder, string> customSpecialFolders = new Dictionary<Environment.SpecialFolder, string>();
            customSpecialFolders.Add(Environment.SpecialFolder.Personal, context.Parameters["PersonalFolder"]);
            customSpecialFolders.Add(Environment.SpecialFolder.DesktopDirectory, context.Parameters["DesktopFolder"]);
            customSpecialFolders.Add(Environment.SpecialFolder.Desktop, context.Parameters["DesktopFolder"]);
            customSpecialFolders.Add(Environment.SpecialFolder.StartMenu, context.Parameters["StartMenuFolder"]);
            customSpecialFolders.Add(Environment.SpecialFolder.Startup, context.Parameters["StartupFolder"]);
            customSpecialFolders.Add(Environment.SpecialFolder.ApplicationData, context.Parameters["AppDataFolder"]);
            return customSpecialFolders;
        }
        #endregion
    }
}
