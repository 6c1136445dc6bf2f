// STAND-IN for the property types of Microsoft.WindowsAPICodePack.Shell (Windows API Code Pack),
// which can't be had here. The real ones read and write a shell item's property through the Windows
// property system; these read and write it in the stand-in's own store (see ShellObject.cs and
// PropertyStore.cs): every read of a value asks the store, every set of Value writes it at once.

using System;

namespace Microsoft.WindowsAPICodePack.Shell.PropertySystem
{
    /// <summary>One property of a shell item, typed loosely.</summary>
    public interface IShellProperty
    {
        /// <summary>The value as stored, or null when the property is unset.</summary>
        object ValueAsObject { get; }

        /// <summary>The type of the value: string[] for multi-valued properties, otherwise string.</summary>
        Type ValueType { get; }

        /// <summary>The value as the shell shows it: multiple values joined with "; ".</summary>
        string FormatForDisplay(PropertyDescriptionFormatOptions format);
    }

    /// <summary>Options for FormatForDisplay.</summary>
    public enum PropertyDescriptionFormatOptions
    {
        None = 0,
    }

    /// <summary>One property of a shell item, with a value of type T (string or string[]).</summary>
    public class ShellProperty<T> : IShellProperty
    {
        private readonly string fullPath;
        private readonly string key;

        internal ShellProperty(string fullPath, string key)
        {
            this.fullPath = fullPath;
            this.key = key;
        }

        /// <summary>Reads the stored value (default when unset); setting it stores it at once.</summary>
        public T Value
        {
            get
            {
                string[] values = PropertyStore.Read(fullPath, key);
                if (values == null)
                    return default(T);
                if (typeof(T) == typeof(string[]))
                    return (T)(object)values;
                return (T)(object)(values.Length > 0 ? values[0] : string.Empty);
            }
            set
            {
                object v = value;
                string[] values;
                if (v == null)
                    values = null;
                else if (v is string[] array)
                    values = array.Length == 0 ? null : (string[])array.Clone();
                else
                    values = new[] { (string)v };
                PropertyStore.Write(fullPath, key, values);
            }
        }

        public object ValueAsObject
        {
            get { return Value; }
        }

        public Type ValueType
        {
            get { return typeof(T); }
        }

        public string FormatForDisplay(PropertyDescriptionFormatOptions format)
        {
            object v = Value;
            if (v == null)
                return string.Empty;
            if (v is string[] values)
                return string.Join("; ", values);
            return (string)v;
        }
    }
}
