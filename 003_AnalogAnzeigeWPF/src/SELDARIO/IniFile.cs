using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace SELDARIO
{
    public class IniFile
    {
        public string path;

        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString")]
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);

        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

        /**
         * INIFile Constructor.
         *
         * PATH: Complete path to INI file.
         **/
        public IniFile(string INIPath)
        {
            path = INIPath;
            string dir = path.Substring(0, path.LastIndexOf(Path.DirectorySeparatorChar));
            Directory.CreateDirectory(dir);
        }

        /**
         * IniWriteValue
         *
         * Key SECTION: Section where the key resides.
         * Key KEY: Key to write its value.
         *
         * Write Value to the INI File.
         **/
        public void IniWriteValue(string Section, string Key, string Value)
        {
            IniWriteValue(path, Section, Key, Value);
        }

        /**
         * IniWriteValue
         *
         * Key SECTION: Section where the key resides.
         * Key KEY: Key to write its value.
         * KEY VALUE: Value of the Key.
         *
         * Write Value to the INI File.
         **/

        public void IniWriteValue(string Filename, string Section, string Key, string Value)
        {
            WritePrivateProfileString(Section, Key, Value, Filename);
        }

        /**
         * IniReadValue
         *
         * Key SECTION: Section of the key to read its value.
         * KEY KEY: Key to return its value.
         *
         * Returns the Value of the Key, an empty string if not found.
         **/

        public string IniReadValue(string Filename, string Section, string Key)
        {
            return IniReadValue(Filename, Section, Key, 255);
        }

        public string IniReadValue(string Filename, string Section, string Key, int BufferSize)
        {
            if (BufferSize < 255)
                BufferSize = 255;

            var temp = new StringBuilder(BufferSize);
            GetPrivateProfileString(Section, Key, "", temp, BufferSize, Filename);
            return temp.ToString();

        }
        public string IniReadValue(string Section, string Key)
        {
            return IniReadValue(path, Section, Key);
        }

        public string IniReadValue(string Section, string Key, int BufferSize)
        {
            return IniReadValue(path, Section, Key, BufferSize);
        }
    }
}
