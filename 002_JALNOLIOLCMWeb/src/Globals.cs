/*
 * Reads and writes INI files through the Win32 profile-string API, and provides static helpers for
 * configuration. The data path comes from appsettings, while credentials and keys come from
 * JALNOLIO_LCM_Web.ini in the application folder. Each getter opens that file again and does not
 * cache the result. Stored secrets are hex-encoded and encrypted twice: EncryptS applies RC4 with
 * a random 12-character salt, prefixes the salt, then applies RC4 to the whole value with a
 * password. DecryptS, called with the password from PL, reverses those steps.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;

namespace JALNOLIO_LCM_Web
{

    public class IniFile
    {
        public string path;

        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString")]
        private static extern long WritePrivateProfileString(string section,
        string key, string val, string filePath);
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(string section,
        string key, string def, StringBuilder retVal,
        int size, string filePath);

        /// <summary>
        /// INIFile Constructor.
        /// </summary>
        public IniFile(string INIPath)
        {
            // The path must contain a directory separator; otherwise LastIndexOf returns -1 and
            // Substring throws. CreateDirectory does nothing if the folder already exists.
            path = INIPath;
            //Determine if there is a path to the file
            string path_name = path.Substring(0, path.LastIndexOf(Path.DirectorySeparatorChar));
            //If there is no path, then create it
            Directory.CreateDirectory(path_name);
        }
        /// <summary>
        /// Write Data to the INI File
        /// </summary>
        /// <param name="Section">Section name</param>
        /// <param name="Key">Key Name</param>
        /// <param name="Value">Value Name</param>
        public void IniWriteValue(string Section, string Key, string Value)
        {
            IniWriteValue(path, Section, Key, Value);
        }

        /// <summary>
        /// Write Data to the INI File
        /// </summary>
        public void IniWriteValue(string Filename, string Section, string Key, string Value)
        {
            // The API's return value is ignored, so a failed write goes unreported.
            WritePrivateProfileString(Section, Key, Value, Filename);
        }

        /// <summary>
        /// Read Data Value From the INI File
        /// </summary>
        public string? IniReadValue(string Filename, string Section, string Key)
        {
            // Values longer than 32766 characters come back cut short, since the buffer holds
            // 32767 including the terminator.
            StringBuilder temp = new StringBuilder(32767);
            // A missing section or key yields the default "", so callers get an empty string
            // rather than null.
            GetPrivateProfileString(Section, Key, "", temp,
                                            32767, Filename);
            return temp.ToString();
        }

        /// <summary>
        /// Read Data Value From the INI File
        /// </summary>
        public string? IniReadValue(string Section, string Key)
        {
            return IniReadValue(path, Section, Key);
        }

    }


    internal static class Globals
    {
        /// <summary>
        /// Supplies the password that every DecryptS call here uses for INI secrets.
        /// </summary>
        public static string PL()
        {
            return RC4(FromHexDump("REPLACE_WITH_KEY_HEX"), "x");
        }

        public static string? JALNOLIOPath()
        {
            string? returnValue = Startup.Configuration.GetSection("Paths:JALNOLIOFolder").Value;
            if (string.IsNullOrEmpty(returnValue))
            {
                // Fallback is the parent of the current directory, which Program sets to the
                // application folder. For a current directory ending in Web\bin, the result is the
                // Web folder with a trailing separator.
                returnValue = Path.GetFullPath(Path.Combine(Environment.CurrentDirectory, ".." + Path.DirectorySeparatorChar));
            }
            return returnValue;
        }

        public static string? AdminUser()
        {
            // Combine the base directory with the file name
            string exePath = AppContext.BaseDirectory;
            // AppContext.BaseDirectory ends with a separator, so the IniFile constructor finds a
            // directory part.
            IniFile MyIni = new IniFile(Path.Combine(exePath, "JALNOLIO_LCM_Web.ini"));
            string? returnValue = MyIni.IniReadValue("Credentials", "AdminUser");
            return returnValue;
        }

        public static bool EMCAPIEnabled()
        {
            // Combine the base directory with the file name
            string exePath = AppContext.BaseDirectory;
            IniFile MyIni = new IniFile(Path.Combine(exePath, "JALNOLIO_LCM_Web.ini"));
            string? returnValueTxt = MyIni.IniReadValue("Settings", "EnableEMCAPI");
            // Only the exact text "1" enables the feature; "true" or an empty value leaves it off.
            bool returnValue = returnValueTxt == "1";
            return returnValue;
        }


        public static string? UserUser()
        {
            // Combine the base directory with the file name
            string exePath = AppContext.BaseDirectory;
            IniFile MyIni = new IniFile(Path.Combine(exePath, "JALNOLIO_LCM_Web.ini"));
            string? returnValue = MyIni.IniReadValue("Credentials", "UserUser");
            return returnValue;
        }


        public static string? AdminPassword()
        {
            // Combine the base directory with the file name
            string exePath = AppContext.BaseDirectory;
            IniFile MyIni = new IniFile(Path.Combine(exePath, "JALNOLIO_LCM_Web.ini"));
            string? returnValue = MyIni.IniReadValue("Credentials", "AdminPass");
            // An empty stored value passes through DecryptS unchanged and comes back as "".
            returnValue = DecryptS(returnValue, PL());
            return returnValue;
        }

        public static string? JWTKey()
        {
            // Combine the base directory with the file name
            string exePath = AppContext.BaseDirectory;
            IniFile MyIni = new IniFile(Path.Combine(exePath, "JALNOLIO_LCM_Web.ini"));
            string? returnValue = MyIni.IniReadValue("Credentials", "JWTKey");
            returnValue = DecryptS(returnValue, PL());
            return returnValue;
        }

        /// <summary>
        /// Reverses EncryptS. The outer layer is hex-decoded and RC4-decrypted with the password,
        /// giving a 12-character salt followed by hex text. That remainder is hex-decoded and
        /// decrypted with the salt. A result shorter than 12 characters after the first step makes
        /// Substring throw.
        /// </summary>
        public static string? DecryptS(string? text, string password)
        {
            if (String.IsNullOrEmpty(text))
            {
                return text;
            }
            string? returnValue = RC4(FromHexDump(text), password);
            string passwordD = returnValue.Substring(0, 12);
            returnValue = returnValue.Substring(12);
            returnValue = RC4(FromHexDump(returnValue), passwordD);
            return returnValue;
        }

        public static string EncryptS(string? text, string password)
        {
            if (!String.IsNullOrEmpty(text))
            {
                // Example: "abc" yields 12 salt characters plus 6 hex digits, giving 18
                // characters. The outer hex dump then doubles that to 36.
                string randomString = GenerateRandomHexString();
                string returnValue = randomString + ToHexDump(RC4(text, randomString));
                returnValue = ToHexDump(RC4(returnValue, password));
                return returnValue;
            }
            return "";
        }

        public static string? UserPassword()
        {
            // Combine the base directory with the file name
            string exePath = AppContext.BaseDirectory;
            IniFile MyIni = new IniFile(Path.Combine(exePath, "JALNOLIO_LCM_Web.ini"));
            string? returnValue = MyIni.IniReadValue("Credentials", "UserPass");
            returnValue = DecryptS(returnValue, PL());
            return returnValue;
        }


        public static string? CertPass()
        {
            // Combine the base directory with the file name
            string exePath = AppContext.BaseDirectory;
            IniFile MyIni = new IniFile(Path.Combine(exePath, "JALNOLIO_LCM_Web.ini"));
            string? returnValue = MyIni.IniReadValue("Credentials", "CertificatePass");
            returnValue = DecryptS(returnValue, PL());
            return returnValue;
        }


        /// <summary>
        /// Picks six random letters with the cryptographic generator and writes each letter's
        /// character code as two hex digits. The result is always 12 characters, the split length
        /// DecryptS relies on.
        /// </summary>
        public static string GenerateRandomHexString()
        {
            const string letters = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz";
            StringBuilder returnValue = new StringBuilder();

            for (int i = 0; i < 6; i++)
            {
                char letter = letters[RandomNumberGenerator.GetInt32(letters.Length)];
                returnValue.Append(((int)letter).ToString("X2"));
            }

            return returnValue.ToString();
        }

        /// <summary>
        /// Implements RC4 over UTF-16 characters: the key schedule shuffles a 256-entry table with
        /// the key characters, then each input character is combined with the next keystream value.
        /// Applying the function twice with the same key restores the text. Any exception, such as
        /// an empty key causing division by zero, is printed and the input is returned unchanged.
        /// </summary>
        public static string RC4(string input, string key)
        {
            try
            {
                StringBuilder returnValue = new StringBuilder();
                int X, Y;
                int J = 0;
                int[] M = new int[256];
                for (int i = 0; i < 256; i++)
                {
                    M[i] = i;
                }

                for (int i = 0; i < 256; i++)
                {
                    J = (key[i % key.Length] + M[i] + J) % 256;
                    X = M[i];
                    M[i] = M[J];
                    M[J] = X;
                }

                int I = 0;
                J = 0;

                foreach (char c in input)
                {
                    I = (I + 1) % 256;
                    J = (M[I] + J) % 256;
                    X = M[I];
                    M[I] = M[J];
                    M[J] = X;
                    // Through CryptXor, a character equal to its keystream value is copied instead
                    // of becoming zero. The round trip therefore holds for every character except
                    // U+0000.
                    returnValue.Append((char)CryptXor(c, M[(M[I] + M[J]) % 256]));
                }

                return returnValue.ToString();
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error: " + ex.Message);
                return input;
            }
        }

        public static int CryptXor(int X1, int X2)
        {
            if (X1 == X2)
            {
                return X1;
            }
            else
            {
                return X1 ^ X2;
            }
        }

        public static string ToHexDump(string str)
        {
            StringBuilder returnValue = new StringBuilder();
            string chars = str;

            foreach (char c in chars)
            {
                // Only characters up to U+00FF give exactly two digits, which is the pair width
                // FromHexDump reads back.
                returnValue.Append(Convert.ToInt32(c).ToString("X2"));
            }
            return returnValue.ToString();
        }

        public static string FromHexDump(string hexString)
        {
            try
            {
                StringBuilder returnValue = new StringBuilder();
                // An odd-length string loses its last digit. Invalid hex throws inside the loop,
                // so the original string is returned.
                byte[] bytes = new byte[hexString.Length / 2];
                for (int i = 0; i < bytes.Length; i++)
                {
                    returnValue.Append((char)Convert.ToInt32(hexString.Substring(i * 2, 2), 16));
                }
                return returnValue.ToString();
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error: " + ex.Message);
                return hexString;
            }
        }
    }
}
