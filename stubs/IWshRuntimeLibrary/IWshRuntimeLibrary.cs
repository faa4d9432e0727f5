// Stand-in for the Windows Script Host Object Model COM interop library (namespace IWshRuntimeLibrary, wshom.ocx):
// only the members that Updater/src/Utilities.vb (CreateShortcut) calls. IWshShortcut.Save writes the shortcut
// as a Shell Link (.lnk) file in the binary form Windows reads: the header (show command, hot key) and a LinkInfo
// holding the target as a local base path.
using System;
using System.IO;
using System.Text;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string FullName { get; }
        string TargetPath { get; set; }
        int WindowStyle { get; set; }
        string Hotkey { get; set; }
        void Save();
    }

    /// <summary>The WshShell object.</summary>
    public class IWshShell_Class
    {
        public virtual object CreateShortcut(string PathLink)
        {
            if (!PathLink.EndsWith(".lnk", StringComparison.OrdinalIgnoreCase) && !PathLink.EndsWith(".url", StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("Shortcut path must end with .lnk or .url: " + PathLink);
            return new IWshShortcut_Class(Path.GetFullPath(PathLink));
        }
    }

    public class IWshShortcut_Class : IWshShortcut
    {
        private static readonly byte[] LinkClsid = new Guid("00021401-0000-0000-C000-000000000046").ToByteArray();

        public IWshShortcut_Class(string fullName) { FullName = fullName; }

        public string FullName { get; }
        public string TargetPath { get; set; } = "";
        public int WindowStyle { get; set; } = 1;
        public string Hotkey { get; set; } = "";

        public void Save()
        {
            using (var ms = new MemoryStream())
            using (var w = new BinaryWriter(ms))
            {
                long now = DateTime.Now.ToFileTime();
                // ShellLinkHeader
                w.Write(0x4C);
                w.Write(LinkClsid);
                w.Write(0x2 | 0x80);            // HasLinkInfo | IsUnicode
                w.Write(0x20);                  // FILE_ATTRIBUTE_ARCHIVE
                w.Write(now); w.Write(now); w.Write(now);
                w.Write(0);                     // FileSize
                w.Write(0);                     // IconIndex
                w.Write(WindowStyle);           // ShowCommand: 1 normal, 3 maximized, 7 minimized
                w.Write(ParseHotkey(Hotkey));
                w.Write((short)0); w.Write(0); w.Write(0);
                // LinkInfo: VolumeID + LocalBasePath + CommonPathSuffix
                byte[] basePath = Encoding.Default.GetBytes(TargetPath + "\0");
                byte[] volumeId = new byte[0x11];
                BitConverter.GetBytes(0x11).CopyTo(volumeId, 0);    // VolumeIDSize
                BitConverter.GetBytes(3).CopyTo(volumeId, 4);       // DRIVE_FIXED
                BitConverter.GetBytes(0x10).CopyTo(volumeId, 12);   // VolumeLabelOffset (empty label)
                int header = 0x1C, volumeOffset = header, baseOffset = volumeOffset + volumeId.Length, suffixOffset = baseOffset + basePath.Length;
                w.Write(suffixOffset + 1);      // LinkInfoSize
                w.Write(header);
                w.Write(1);                     // VolumeIDAndLocalBasePath
                w.Write(volumeOffset);
                w.Write(baseOffset);
                w.Write(0);                     // CommonNetworkRelativeLinkOffset
                w.Write(suffixOffset);
                w.Write(volumeId);
                w.Write(basePath);
                w.Write((byte)0);
                w.Write(0);                     // TerminalBlock
                w.Flush();
                File.WriteAllBytes(FullName, ms.ToArray());
            }
        }

        /// <summary>"Ctrl+Alt+Z" -> low byte the virtual key, high byte HOTKEYF_SHIFT 1 / CONTROL 2 / ALT 4.</summary>
        private static short ParseHotkey(string hotkey)
        {
            if (string.IsNullOrWhiteSpace(hotkey)) return 0;
            int modifiers = 0, key = 0;
            foreach (string part in hotkey.Split('+'))
            {
                string p = part.Trim().ToUpperInvariant();
                if (p == "CTRL" || p == "CONTROL") modifiers |= 2;
                else if (p == "ALT") modifiers |= 4;
                else if (p == "SHIFT") modifiers |= 1;
                else if (p.Length == 1 && char.IsLetterOrDigit(p[0])) key = p[0];
                else if (p.Length > 1 && p[0] == 'F' && int.TryParse(p.Substring(1), out int f) && f >= 1 && f <= 24) key = 0x6F + f;
                else throw new ArgumentException("Invalid hot key: " + hotkey);
            }
            return (short)(modifiers << 8 | key);
        }
    }
}
