// STAND-IN for IWshRuntimeLibrary, the interop assembly of the COM "Windows Script Host Object Model"
// (the WScript.Shell object, wshom.ocx). It can't be had here: it is a Windows COM server, there is
// no tlbimp on Linux, and under Mono creating it from its CLSID aborts the runtime.
//
// What the real one does for this product: WScript.Shell's CreateShortcut(path) opens a shortcut
// (.lnk) file, and the shortcut's TargetPath is the path of the file it points at. FileSync's
// ProcessItems.GetLocalPath uses that to turn the shortcuts in the recent-items folder into the
// files the user opened.
//
// What this stand-in does: only the members called, with real behaviour.
// - WshShellClass carries [ProgId("WScript.Shell")], so CreateObject("WScript.Shell") makes it under
//   Mono (this assembly has to be loaded when CreateObject runs).
// - CreateShortcut(path) really reads the .lnk file, in the Shell Link Binary File Format
//   (MS-SHLLINK): the 0x4C-byte header with LinkCLSID 00021401-0000-0000-C000-000000000046,
//   LinkFlags; when HasLinkTargetIDList (0x1) is set, the ID list (its size is the next UInt16) is
//   skipped; when HasLinkInfo (0x2) is set, the LinkInfo structure is read and TargetPath is its
//   LocalBasePath (the null-terminated ANSI string at LocalBasePathOffset, present when the
//   VolumeIDAndLocalBasePath flag is set) followed by its CommonPathSuffix. A shortcut without a
//   local base path (ID list only, or a network target) gives an empty TargetPath here.
// - As the real one does: a path without the .lnk extension (any case) throws ArgumentException;
//   a .lnk that does not exist gives a shortcut whose TargetPath is empty. A malformed .lnk throws
//   InvalidDataException (or EndOfStreamException when it is cut short).

using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace IWshRuntimeLibrary
{
    /// <summary>The WScript.Shell object.</summary>
    public interface WshShell
    {
        /// <summary>Opens the shortcut file at path; the result is a WshShortcut.</summary>
        object CreateShortcut(string PathLink);
    }

    /// <summary>A shortcut (.lnk) file.</summary>
    public interface WshShortcut
    {
        /// <summary>The path the shortcut points at.</summary>
        string TargetPath { get; }
    }

    /// <summary>The class behind the ProgId "WScript.Shell".</summary>
    [ProgId("WScript.Shell")]
    public class WshShellClass : WshShell
    {
        public WshShellClass()
        {
        }

        public object CreateShortcut(string PathLink)
        {
            if (!string.Equals(Path.GetExtension(PathLink), ".lnk", StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("A shortcut path must end with \".lnk\".", "PathLink");
            if (!File.Exists(PathLink))
                return new WshShortcutClass(string.Empty);
            return new WshShortcutClass(ShellLinkReader.ReadTargetPath(File.ReadAllBytes(PathLink)));
        }
    }

    /// <summary>A shortcut read by WshShellClass.CreateShortcut.</summary>
    public class WshShortcutClass : WshShortcut
    {
        private readonly string targetPath;

        internal WshShortcutClass(string targetPath)
        {
            this.targetPath = targetPath;
        }

        public string TargetPath
        {
            get { return targetPath; }
        }
    }

    /// <summary>Reads a link target from the Shell Link Binary File Format (MS-SHLLINK).</summary>
    internal static class ShellLinkReader
    {
        private const int HeaderSize = 0x4C;
        private static readonly Guid LinkClsid = new Guid("00021401-0000-0000-C000-000000000046");
        private const uint HasLinkTargetIDList = 0x1;
        private const uint HasLinkInfo = 0x2;
        private const uint VolumeIDAndLocalBasePath = 0x1;

        internal static string ReadTargetPath(byte[] data)
        {
            // ShellLinkHeader: HeaderSize, LinkCLSID, LinkFlags, ... (0x4C bytes in all).
            if (data.Length < HeaderSize || BitConverter.ToUInt32(data, 0) != HeaderSize)
                throw new InvalidDataException("Not a shell link: bad header size.");
            byte[] clsid = new byte[16];
            Array.Copy(data, 4, clsid, 0, 16);
            if (new Guid(clsid) != LinkClsid)
                throw new InvalidDataException("Not a shell link: bad LinkCLSID.");
            uint linkFlags = BitConverter.ToUInt32(data, 0x14);
            int pos = HeaderSize;

            // LinkTargetIDList: IDListSize (UInt16), then the IDList itself.
            if ((linkFlags & HasLinkTargetIDList) != 0)
            {
                Need(data, pos, 2);
                pos += 2 + BitConverter.ToUInt16(data, pos);
            }

            if ((linkFlags & HasLinkInfo) == 0)
                return string.Empty;

            // LinkInfo: LinkInfoSize, LinkInfoHeaderSize, LinkInfoFlags, VolumeIDOffset,
            // LocalBasePathOffset, CommonNetworkRelativeLinkOffset, CommonPathSuffixOffset, ...
            // Offsets count from the start of LinkInfo.
            Need(data, pos, 0x1C);
            int linkInfo = pos;
            uint linkInfoSize = BitConverter.ToUInt32(data, linkInfo);
            uint linkInfoHeaderSize = BitConverter.ToUInt32(data, linkInfo + 4);
            if (linkInfoSize < 0x1C || linkInfoHeaderSize < 0x1C || linkInfoHeaderSize > linkInfoSize)
                throw new InvalidDataException("Malformed shell link: bad LinkInfo sizes.");
            Need(data, linkInfo, (int)linkInfoSize);
            uint linkInfoFlags = BitConverter.ToUInt32(data, linkInfo + 8);
            if ((linkInfoFlags & VolumeIDAndLocalBasePath) == 0)
                return string.Empty;
            uint localBasePathOffset = BitConverter.ToUInt32(data, linkInfo + 0x10);
            uint commonPathSuffixOffset = BitConverter.ToUInt32(data, linkInfo + 0x18);
            string localBasePath = AnsiString(data, linkInfo, linkInfoSize, localBasePathOffset);
            string commonPathSuffix = AnsiString(data, linkInfo, linkInfoSize, commonPathSuffixOffset);
            return localBasePath + commonPathSuffix;
        }

        private static void Need(byte[] data, int pos, int count)
        {
            if (pos < 0 || count < 0 || (long)pos + count > data.Length)
                throw new EndOfStreamException("Malformed shell link: it ends too soon.");
        }

        /// <summary>The null-terminated string at offset within LinkInfo, in the system code page.</summary>
        private static string AnsiString(byte[] data, int linkInfo, uint linkInfoSize, uint offset)
        {
            if (offset >= linkInfoSize)
                throw new InvalidDataException("Malformed shell link: string offset outside LinkInfo.");
            int start = linkInfo + (int)offset;
            int end = linkInfo + (int)linkInfoSize;
            int zero = Array.IndexOf(data, (byte)0, start, end - start);
            if (zero < 0)
                throw new InvalidDataException("Malformed shell link: unterminated string in LinkInfo.");
            return Encoding.Default.GetString(data, start, zero - start);
        }
    }
}
