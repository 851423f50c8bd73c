// Stand-in for the Windows Script Host's "WScript.Shell" COM object, which Mono has no COM to create.
// CreateObject("WScript.Shell") finds this class by its ProgId. Only what 009_VStudioUpgradeSetup calls:
// CreateShortcut(path) and, on the shortcut, TargetPath, WindowStyle and Save(), which writes a shell link
// (.lnk) file that points at the target by its local path.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace IWshRuntimeLibrary
{
    [ComVisible(true), ProgId("WScript.Shell")]
    public class WshShell
    {
        public WshShortcut CreateShortcut(string pathLink) => new WshShortcut(pathLink);
    }

    [ComVisible(true)]
    public class WshShortcut
    {
        public WshShortcut(string fullName) { FullName = fullName; }
        public string FullName { get; }
        public string TargetPath { get; set; } = "";
        public int WindowStyle { get; set; } = 1;

        public void Save()
        {
            byte[] basePath = Encoding.Default.GetBytes(TargetPath + "\0");
            byte[] volumeId = { 0x11, 0, 0, 0, 3, 0, 0, 0, 0, 0, 0, 0, 0x10, 0, 0, 0, 0 }; // fixed drive, empty label
            const int linkInfoHeader = 0x1C;
            int linkInfoSize = linkInfoHeader + volumeId.Length + basePath.Length + 1;
            using (var w = new BinaryWriter(File.Create(FullName)))
            {
                // Shell link header: size, link CLSID, flags (HasLinkInfo), attributes, times, size, icon, show command.
                w.Write(0x4C);
                w.Write(new Guid("00021401-0000-0000-C000-000000000046").ToByteArray());
                w.Write(0x2);
                w.Write(0);
                w.Write(new byte[24]);
                w.Write(0);
                w.Write(0);
                w.Write(WindowStyle);
                w.Write(new byte[12]);
                // LinkInfo: volume ID and local base path, empty common path suffix.
                w.Write(linkInfoSize);
                w.Write(linkInfoHeader);
                w.Write(1);
                w.Write(linkInfoHeader);
                w.Write(linkInfoHeader + volumeId.Length);
                w.Write(0);
                w.Write(linkInfoSize - 1);
                w.Write(volumeId);
                w.Write(basePath);
                w.Write((byte)0);
                w.Write(0); // terminal block
            }
        }
    }
}
