// Stand-in for the Windows Script Host object model (wshom), for ShortcutsInstaller. There is no
// COM here. It holds only what the installer calls: the special folders, writing and deleting
// registry entries, and shortcuts. A shortcut is saved as a small text file naming its target,
// description and icon, not as Windows' binary shortcut format.
using System;
using System.IO;
using Microsoft.Win32;

namespace wshom
{
    public class WshShellClass
    {
        private WshCollection specialFolders = new WshCollection();

        public WshCollection SpecialFolders
        {
            get { return specialFolders; }
        }

        /// <summary>
        /// Writes a registry value. A name ending in "\" names a key, whose default value is written.
        /// </summary>
        public void RegWrite(string Name, object Value, object Type)
        {
            if ((string)Type != "REG_SZ")
            {
                throw new ArgumentException("Only REG_SZ values are written.", "Type");
            }
            string valueName;
            using (RegistryKey key = OpenKey(Name, true, out valueName))
            {
                key.SetValue(valueName, Value.ToString(), RegistryValueKind.String);
            }
        }

        /// <summary>
        /// Deletes a value, or, for a name ending in "\", a key without subkeys.
        /// </summary>
        public void RegDelete(string Name)
        {
            string valueName;
            if (Name.EndsWith("\\"))
            {
                string path = Name.TrimEnd('\\');
                using (RegistryKey parent = OpenKey(path.Substring(0, path.LastIndexOf('\\') + 1), false, out valueName))
                {
                    parent.DeleteSubKey(path.Substring(path.LastIndexOf('\\') + 1));
                }
            }
            else
            {
                using (RegistryKey key = OpenKey(Name, false, out valueName))
                {
                    key.DeleteValue(valueName);
                }
            }
        }

        public object CreateShortcut(string PathLink)
        {
            return new WshShortcut(PathLink);
        }

        /// <summary>
        /// Opens the key of a registry name: its root, then every part up to the last "\". What
        /// follows that is the value name, empty for a key's default value.
        /// </summary>
        private static RegistryKey OpenKey(string Name, bool Create, out string ValueName)
        {
            int slash = Name.IndexOf('\\');
            int last = Name.LastIndexOf('\\');
            ValueName = Name.Substring(last + 1);
            RegistryKey root = Root(Name.Substring(0, slash));
            string path = last > slash ? Name.Substring(slash + 1, last - slash - 1) : "";
            RegistryKey key = Create ? root.CreateSubKey(path) : root.OpenSubKey(path, true);
            if (key == null)
            {
                throw new ArgumentException("Unable to open registry key \"" + Name + "\".");
            }
            return key;
        }

        private static RegistryKey Root(string Name)
        {
            switch (Name.ToUpperInvariant())
            {
                case "HKCR":
                case "HKEY_CLASSES_ROOT":
                    return Registry.ClassesRoot;
                case "HKCU":
                case "HKEY_CURRENT_USER":
                    return Registry.CurrentUser;
                case "HKLM":
                case "HKEY_LOCAL_MACHINE":
                    return Registry.LocalMachine;
                case "HKU":
                case "HKEY_USERS":
                    return Registry.Users;
                default:
                    throw new ArgumentException("Unknown registry root \"" + Name + "\".");
            }
        }
    }

    public class WshCollection
    {
        /// <summary>
        /// The folder of a special folder's name, such as "AllUsersDesktop"; an empty string for
        /// a name it does not know.
        /// </summary>
        public object Item(ref object Index)
        {
            switch (Index.ToString())
            {
                case "AllUsersDesktop":
                    return Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory);
                case "Desktop":
                    return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);
                default:
                    return "";
            }
        }
    }

    public interface IWshShortcut
    {
        string TargetPath { get; set; }
        string Description { get; set; }
        string IconLocation { get; set; }
        void Save();
    }

    public class WshShortcut : IWshShortcut
    {
        private string fullName;

        public WshShortcut(string FullName)
        {
            fullName = FullName;
        }

        public string TargetPath { get; set; }
        public string Description { get; set; }
        public string IconLocation { get; set; }

        public void Save()
        {
            File.WriteAllLines(fullName, new string[] {
                "[Shortcut]", "Target=" + TargetPath, "Description=" + Description, "Icon=" + IconLocation });
        }
    }
}
