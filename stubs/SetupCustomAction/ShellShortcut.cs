// Stand-in for the third-party ShellShortcut wrapper over the Windows shell's COM link objects
// (IShellLink/IPersistFile), which no registry serves. Save writes the Shell Link (.lnk) binary
// format itself: header, LinkInfo with the local target path, then the name, working directory and
// icon strings.
using System;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace SetupCustomAction.MSjogren.Samples.ShellLink.VB
{
    public class ShellShortcut
    {
        private readonly string linkPath;

        public ShellShortcut(string linkPath)
        {
            this.linkPath = linkPath;
        }

        public string Path { get; set; }
        public string IconPath { get; set; }
        public int IconIndex { get; set; }
        public string Description { get; set; }
        public string WorkingDirectory { get; set; }
        public ProcessWindowStyle WindowStyle { get; set; }

        public void Save()
        {
            using (BinaryWriter w = new BinaryWriter(File.Create(linkPath)))
            {
                int flags = 0x02 | 0x80; // HasLinkInfo, IsUnicode
                if (!string.IsNullOrEmpty(Description)) flags |= 0x04;
                if (!string.IsNullOrEmpty(WorkingDirectory)) flags |= 0x10;
                if (!string.IsNullOrEmpty(IconPath)) flags |= 0x40;
                w.Write(0x4C);
                w.Write(new Guid("00021401-0000-0000-C000-000000000046").ToByteArray());
                w.Write(flags);
                w.Write(Directory.Exists(Path) ? 0x10 : 0x80);
                w.Write(new byte[24]); // creation, access and write times
                w.Write(File.Exists(Path) ? (int)new FileInfo(Path).Length : 0);
                w.Write(IconIndex);
                w.Write(WindowStyle == ProcessWindowStyle.Maximized ? 3 : WindowStyle == ProcessWindowStyle.Minimized ? 7 : 1);
                w.Write(new byte[12]); // hot key and reserved

                byte[] basePath = Encoding.Default.GetBytes(Path + "\0");
                const int volumeIdSize = 0x11;
                int pathOffset = 0x1C + volumeIdSize;
                w.Write(pathOffset + basePath.Length + 1); // LinkInfo size
                w.Write(0x1C);
                w.Write(1); // VolumeIDAndLocalBasePath
                w.Write(0x1C);
                w.Write(pathOffset);
                w.Write(0); // no network link
                w.Write(pathOffset + basePath.Length);
                w.Write(volumeIdSize);
                w.Write(3); // fixed drive
                w.Write(0); // serial number
                w.Write(0x10); // empty volume label follows
                w.Write((byte)0);
                w.Write(basePath);
                w.Write((byte)0); // empty common path suffix

                foreach (string s in new[] { Description, WorkingDirectory, IconPath })
                {
                    if (string.IsNullOrEmpty(s)) continue;
                    w.Write((ushort)s.Length);
                    w.Write(Encoding.Unicode.GetBytes(s));
                }
                w.Write(0); // terminal block
            }
        }
    }
}
