/*
 * Holds process-wide state in public static fields and a set of static helpers that the rest of
 * the program calls directly. WriteResult records a message under the section named by IP in the
 * shared myIniFile, so both fields must be assigned before it is called. The settings and
 * credential readers each open SELDARIO.ini in the application base directory afresh on every
 * call. Stored passwords are hex text that DecryptS unwraps with two RC4 passes, starting from the
 * key PL returns. The remaining helpers slice HTML and plain text by case-insensitive searches and
 * return an empty string, 0 or -1 when nothing matches.
 */
using System;
using System.IO;
using System.Linq;
using System.Diagnostics; // For Process
using System.Text.RegularExpressions;
using Microsoft.Playwright; // For IPage

namespace SELDARIO
{
    public static class Globals
    {
        public static bool PopupMessage = false;

        /// <summary>
        /// Resolved once when the class is first used, so it always points next to the executable,
        /// whatever the current directory is later.
        /// </summary>
        public static string ResultFileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WS2Result.ini");
        public static bool ReenableIPPSPrinting = false;
        public static bool IsPlatform305 = false;
        public static string LastMessage = "";
        public static string ProcessNumber = "";
        public static string HTTPStartCall = "";
        public static string CanonPlatform;
        public static string iRType;
        public static string HTTPCall;
        public static string StartPort = "";
        public static bool KeepLogs = false;

        public static string IP;
        public static IniFile myIniFile;
        public static bool UseOnlyCanonPorts = false;
        public static string SerialNumber = "";
        public static int RequestedLoginMethod = 0;
        public static int LoginMethod = 0;
        public static bool JSAlert = false;
        public static bool Alert404 = false;
        public static bool Alert401 = false;
        /// <summary>
        /// Starts at 1, while GetLogging returns 0 when the setting is missing or not a number.
        /// </summary>
        public static int Logging = 1;

        public static void WriteResult(string SetCommand, string Text)
        {
            // LastMessage is set before the INI write and the log call, so it already holds the
            // text if either of them throws.
            LastMessage = Text;

            myIniFile.IniWriteValue(IP, SetCommand, Text);
            Logger.Log(Text);
        }
        public static string GetStringBetween(string content, string cutFrom, string cutTo, int startAt = 1)
        {
            // startAt is 1-based, and values of 0 or below are clamped to index 0. Both strings
            // are lowered, so matching ignores case but the slice is cut from the original
            // content. For example, "<B>x</b>" with "<b>" and "</b>" gives "x".
            int startIndex = content.ToLowerInvariant().IndexOf(cutFrom.ToLowerInvariant(), Math.Max(startAt - 1, 0));
            if (startIndex >= 0)
            {
                startIndex += cutFrom.Length;
                // The end marker is searched only after the start marker, so an end marker that
                // appears earlier in the text is ignored.
                int endIndex = content.ToLowerInvariant().IndexOf(cutTo.ToLowerInvariant(), startIndex);
                if (endIndex >= 0)
                {
                    return content.Substring(startIndex, endIndex - startIndex);
                }
            }
            return "";
        }

        public static string CreateCertName(string CertName)
        {
            string shortName = CertName;
            int dotIndex = CertName.IndexOf(".");
            if (dotIndex >= 0)
                shortName = CertName.Substring(0, dotIndex);

            DateTime now = DateTime.Now;
            // Appends "_" plus a two-digit year, month and day from local time, so names made on
            // the same day are identical.
            string addText = "_" + (now.Year % 100).ToString("00") + now.Month.ToString("00") + now.Day.ToString("00");
            string newName = shortName + addText;
            // The result is capped at 24 characters, and the date suffix is cut first. For
            // example, a 20-character short name plus the 7-character suffix gives 27 characters,
            // so the last three date digits are lost.
            if (newName.Length > 24)
                newName = newName.Substring(0, 24);
            return newName;
        }
        public static string GetDummy()
        {
            // Milliseconds since local midnight, from 0 to 86399999, so the value starts again
            // from zero each day.
            return ((long)DateTime.Now.TimeOfDay.TotalMilliseconds).ToString();
        }

        public static string PL()
        {
            return RC4(FromHexDump("48C75A71A6"), "x");
        }

        public static string GetPassword(string PWName)
        {
            IniFile myIniFile;
            string s = System.AppContext.BaseDirectory;
            // This local declaration hides the static myIniFile field, so reading settings never
            // touches the result file. Constructing IniFile also creates the directory if it is
            // missing.
            myIniFile = new IniFile(Path.Combine(s, "SELDARIO.ini"));
            string pw = myIniFile.IniReadValue("Credentials", PWName);
            pw = DecryptS(pw, PL());
            return pw;
        }
        public static string CertificateBasePath()
        {
            IniFile myIniFile;
            string s = System.AppContext.BaseDirectory;
            myIniFile = new IniFile(Path.Combine(s, "SELDARIO.ini"));
            string s1 = myIniFile.IniReadValue("Settings", "CertificateBasePath");
            return s1;
        }
        public static bool GetKeepLogs()
        {
            IniFile myIniFile;
            string s = System.AppContext.BaseDirectory;
            myIniFile = new IniFile(Path.Combine(s, "SELDARIO.ini"));
            string s1 = myIniFile.IniReadValue("Settings", "KeepLogs");
            return s1 == "1";
        }
        public static bool GetUseOnlyCanonPorts()
        {
            IniFile myIniFile;
            string s = System.AppContext.BaseDirectory;
            myIniFile = new IniFile(Path.Combine(s, "SELDARIO.ini"));
            string s1 = myIniFile.IniReadValue("Settings", "UseOnlyCanonPorts");
            return s1 == "1";
        }
        public static int GetLogging()
        {
            IniFile myIniFile;
            string s = System.AppContext.BaseDirectory;
            myIniFile = new IniFile(Path.Combine(s, "SELDARIO.ini"));
            string s1 = myIniFile.IniReadValue("Settings", "Logging");
            // An unparsable or missing value leaves result at 0.
            int.TryParse(s1, out int result);
            return result;
        }

        public static int GetFirstPageTimeout()
        {
            IniFile myIniFile;
            string s = System.AppContext.BaseDirectory;
            myIniFile = new IniFile(Path.Combine(s, "SELDARIO.ini"));
            string s1 = myIniFile.IniReadValue("Settings", "FirstPageTimeout");
            int.TryParse(s1, out int result);
            // A missing, zero or non-numeric value falls back to 15 seconds. The value is read in
            // seconds and returned in milliseconds, so "30" becomes 30000.
            if (result == 0) result = 15;
            return result * 1000;
        }
        public static string GetUser(string UNName)
        {
            IniFile myIniFile;
            string s = System.AppContext.BaseDirectory;
            myIniFile = new IniFile(Path.Combine(s, "SELDARIO.ini"));
            string s1 = myIniFile.IniReadValue("Credentials", UNName);
            return s1;
        }
        public static string DecryptS(string text, string password)
        {
            if (string.IsNullOrEmpty(text))
            {
                return text;
            }
            else
            {
                // The outer RC4 pass yields a 12-character inner key followed by hex text. The
                // decrypted outer text must therefore be at least 12 characters, or Substring
                // throws; this exception is not caught here.
                string s = RC4(FromHexDump(text), password);
                string key = s.Substring(0, 12);
                s = s.Substring(12);
                return RC4(FromHexDump(s), key);
            }
        }
        public static string RC4(string input, string key)
        {
            try
            {
                System.Text.StringBuilder RC4 = new System.Text.StringBuilder();
                int swapChar;
                int i, j;

                j = 0;
                // Key scheduling builds a 256-entry permutation from the key characters. If the
                // key is empty, the modulo divides by zero and the catch returns input unchanged.
                int[] SBox = new int[256];
                for (int x = 0; x < 256; x++)
                    SBox[x] = x;
                for (int x = 0; x < 256; x++)
                {
                    j = (key[x % key.Length] + SBox[x] + j) % 256;
                    swapChar = SBox[x];
                    SBox[x] = SBox[j];
                    SBox[j] = swapChar;
                }
                j = 0;
                i = 0;
                // Each input character is combined with the next keystream value. Because the
                // operation is symmetric, the same call both encrypts and decrypts.
                for (int x = 0; x < input.Length; x++)
                {
                    i = (i + 1) % 256;
                    j = (SBox[i] + j) % 256;
                    swapChar = SBox[i];
                    SBox[i] = SBox[j];
                    SBox[j] = swapChar;
                    RC4.Append((char)CryptXor(input[x], SBox[(SBox[i] + SBox[j]) % 256]));
                }
                return RC4.ToString();
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: " + e.Message);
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
            int i;
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            string b = str;
            for (i = 0; i < b.Length; i++)
            {
                char c = b[i];
                // "X2" is a minimum width, so characters above 0xFF produce more than two digits
                // and do not round-trip through FromHexDump.
                sb.Append(Convert.ToInt32(c).ToString("X2"));
            }
            return sb.ToString();
        }

        public static string FromHexDump(string hexString)
        {
            try
            {
                System.Text.StringBuilder retVal1 = new System.Text.StringBuilder();
                // Each pair of hex digits becomes one character, and with an odd length the last
                // digit is dropped. Invalid hex makes Convert throw, and the catch returns the
                // input unchanged.
                byte[] doc = new byte[hexString.Length / 2];
                for (int i = 0; i < doc.Length; i++)
                    retVal1.Append((char)Convert.ToInt32(hexString.Substring(i * 2, 2), 16));
                return retVal1.ToString();
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: " + e.Message);
                return hexString;
            }
        }


        public static string GetLexmarkSelectedOption(string HTM, string ID)
        {
            int P1 = HTM.IndexOf($"id=\"{ID}\"", StringComparison.OrdinalIgnoreCase);
            if (P1 >= 0)
            {
                // The search is limited to the text from the id attribute up to the next closing
                // select tag, so options from other lists are not matched.
                int P2 = HTM.IndexOf("</select>", P1, StringComparison.OrdinalIgnoreCase);
                if (P2 > P1)
                {
                    string HTM1 = HTM.Substring(P1, P2 - P1);
                    P2 = HTM1.IndexOf("selected=", StringComparison.OrdinalIgnoreCase);
                    if (P2 >= 0)
                    {
                        // The search runs backwards from the first "selected=" to reach the value
                        // attribute of that same option tag.
                        P1 = HTM1.LastIndexOf("value=", P2, StringComparison.OrdinalIgnoreCase);
                        if (P1 >= 0)
                        {
                            P1 += "value=".Length;
                            // The "- 1" drops the character just before "selected=". For example,
                            // value="A4" selected gives "A4" with quotes, which the next line
                            // strips to A4.
                            string Result = HTM1.Substring(P1, P2 - P1 - 1);
                            Result = Result.Replace("\"", "").Trim();
                            return Result;
                        }
                    }
                }
            }
            return "";
        }
        public static int ValInt(string s)
        {
            // Only leading digits after optional whitespace are taken, so "  42px" gives 42, while
            // "abc", "-5" and null give 0.
            Match m = Regex.Match(s ?? "", @"^\s*(\d+)");
            return m.Success ? int.Parse(m.Groups[1].Value) : 0;
        }
        public static string ConvertXToIntDate(string XDate, string Seperator = "-")
        {
            try
            {
                // Parsing uses the current culture. The output is year, month, day joined by
                // Seperator, then a space and a 24-hour time, and any parse failure gives "".
                DateTime XDat = DateTime.Parse(XDate);
                return $"{XDat.Year:0000}{Seperator}{XDat.Month:00}{Seperator}{XDat.Day:00} {XDat.Hour:00}:{XDat.Minute:00}:{XDat.Second:00}";
            }
            catch
            {
                return "";
            }
        }
        public static int FindXInstrRev(int startPos, int x, string str, string searchStr)
        {
            int i = 0;
            int result = -1;
            int pos = -1;

            if (string.IsNullOrEmpty(str) || string.IsNullOrEmpty(searchStr) || x <= 0)
                return -1;

            // An out-of-range startPos means the search starts from the end of the string.
            if (startPos < 0 || startPos >= str.Length)
                startPos = str.Length - 1;

            while (true)
            {
                if (pos == -1)
                    pos = startPos;
                else
                    pos = result - 1;

                int previousResult = result;

                if (pos < 0)
                    return i <= x ? -1 : previousResult;

                // This is a case-insensitive backward search for the x-th occurrence. The loop
                // searches once more than x and returns the previous hit. For example, with
                // "a.b.c.d", "." and x=2, the hits are 5, 3 and 1, and the method returns 3.
                result = str.LastIndexOf(searchStr, pos, StringComparison.OrdinalIgnoreCase);
                i++;

                // If the string runs out before x hits are found, the result is -1.
                if (result < 0 || i > x)
                    return (result < 0 && i <= x) ? -1 : previousResult;

                // keep looping until found enough or no more
            }
        }
    }
}
