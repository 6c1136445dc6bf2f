// STAND-IN for Microsoft.WindowsAPICodePack.Shell, the Windows API Code Pack's shell library.
// It can't be had here: NuGet here serves none of its packages, and the real one wraps the Windows
// shell's COM property system, which Mono on Linux does not have.
//
// What the real library does for this product: ShellObject.FromParsingName(path) opens a file or
// folder in the shell namespace, and Properties.GetProperty("System.Keywords") gives that item's
// "Tags" property, which the product reads (FormatForDisplay) and writes (ShellProperty<string[]>.Value)
// to mark each file with its item id.
//
// What this stand-in does: only the members FileSync's ProcessItems calls, with real behaviour.
// Properties are really stored and read per file, in one small tab-separated file kept OUTSIDE any
// folder the product watches, so no file is ever added beside the tagged files:
//     Environment.GetFolderPath(ApplicationData)/Peldavan/ShellProperties/properties.tsv
// (under Mono ApplicationData is $XDG_CONFIG_HOME or ~/.config). Each line is
//     full path <TAB> property key <TAB> value [<TAB> value ...]
// with '\', TAB, CR and LF escaped as \\, \t, \r, \n. The file is read on every access and rewritten
// on every write, under a lock file (created exclusively) so that two processes can share it:
// a value set by one process is seen at once by the next read in any process.
// Keys are the file's full path: backslashes are turned into '/' on non-Windows systems (the product
// passes Windows-style paths and runs with MONO_IOMAP=all) before Path.GetFullPath, so "a\b" and
// "a/b" name the same file.
// "System.Keywords" is multi-valued (ValueType string[], FormatForDisplay joins the values with "; ",
// as the Windows shell shows tags; setting no values clears it). Any other key is a single string.
// An unset property has ValueAsObject null.
// Unlike the real property, which lives with the file (inside it, for formats that hold keywords),
// a value here stays with the path: a copy or a moved file does not carry it.

using System;
using System.IO;
using Microsoft.WindowsAPICodePack.Shell.PropertySystem;

namespace Microsoft.WindowsAPICodePack.Shell
{
    /// <summary>A file or folder of the shell namespace, opened by its path.</summary>
    public class ShellObject
    {
        private ShellObject(string fullPath)
        {
            Properties = new ShellProperties(fullPath);
        }

        /// <summary>Opens an existing file or folder; throws for any other path.</summary>
        public static ShellObject FromParsingName(string parsingName)
        {
            string fullPath = PropertyStore.NormalisePath(parsingName);
            if (!File.Exists(fullPath) && !Directory.Exists(fullPath))
                throw new FileNotFoundException("The path is neither an existing file nor folder.", parsingName);
            return new ShellObject(fullPath);
        }

        /// <summary>The item's shell properties.</summary>
        public ShellProperties Properties { get; }
    }

    /// <summary>The shell properties of one ShellObject.</summary>
    public class ShellProperties
    {
        private readonly string fullPath;

        internal ShellProperties(string fullPath)
        {
            this.fullPath = fullPath;
        }

        /// <summary>The property with this canonical name, e.g. "System.Keywords".</summary>
        public IShellProperty GetProperty(string canonicalName)
        {
            if (PropertyStore.IsMultiValued(canonicalName))
                return new ShellProperty<string[]>(fullPath, canonicalName);
            return new ShellProperty<string>(fullPath, canonicalName);
        }
    }
}
