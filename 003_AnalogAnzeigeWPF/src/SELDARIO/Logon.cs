using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Playwright;

namespace SELDARIO
{
    /// <summary>
    /// Opens the device's Remote UI, tells the platform from its start page and logs in with the
    /// SELDARIO.ini credentials. Sets Globals.HTTPCall, iRType, CanonPlatform, SerialNumber and
    /// LoginMethod, which every job reads. Returns the device type, or "-1" (offline), "-2"
    /// (login manager failure) or "-3" (login failure).
    /// </summary>
    internal class Logon
    {
        // Login methods. RequestedLoginMethod 0 takes the first one the login page offers.
        //   1 = System Manager ID/PIN   ([Credentials] Username / Password)
        //   2 = user authentication     ([Credentials] MfpRuiUser / MfpRuiPass)
        //   3 = password only           ([Credentials] LBPRuiPass)
        //   4 = domain (login manager)  ([Credentials] LMDomain / LMUser / LMPass), failure gives "-2"

        public static async Task<string> DoLogon(IPage page, string host, string SetCommand, PlaywrightEngine engine)
        {
            Globals.iRType = "";
            Globals.CanonPlatform = "";
            Globals.SerialNumber = "";
            Globals.LoginMethod = 0;
            Globals.JSAlert = false;

            string baseUrl = Globals.HTTPStartCall + "://" + host + ":" + Globals.StartPort;

            Globals.WriteResult(SetCommand, "logging in ...");
            Logger.Log("Opening " + baseUrl + " ...");

            IResponse resp;
            try
            {
                resp = await page.GotoAsync(baseUrl + "/", new PageGotoOptions { Timeout = Globals.GetFirstPageTimeout(), WaitUntil = WaitUntilState.Load });
            }
            catch (Exception ex)
            {
                Logger.Log("No answer from " + baseUrl + ": " + ex.Message);
                return "-1";
            }

            // A start page behind HTTP basic authentication gets the System Manager credentials
            // on every request to the device (its scheme, host and port), and on no other.
            if (resp != null && resp.Status == 401)
            {
                string user = Globals.GetUser("Username");
                string pass = Globals.GetPassword("Password");
                await engine.ApplyBasicAuthAsync(user, pass);
                resp = await page.GotoAsync(baseUrl + "/", new PageGotoOptions { Timeout = Globals.GetFirstPageTimeout(), WaitUntil = WaitUntilState.Load });
                if (resp != null && resp.Status == 401)
                {
                    Logger.Log("Basic authentication refused.");
                    return "-3";
                }
                Globals.LoginMethod = 1;
            }
            await FH.WaitForPageReadyAsync(page);

            string html = await FH.GetHTMLAsync(page);
            string text = await PageTextAsync(page);

            string result;
            if (html.IndexOf("Lexmark", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                // ---------- Lexmark: single-page UI, the jobs click their way from its start page ----------
                Globals.iRType = "Lexmark";
                Globals.HTTPCall = baseUrl;
                result = await FormLogonAsync(page, baseUrl + "/", null);
                if (result != "") return result;
                // The jobs start from the home page with its Settings/Status links.
                if (page.Url.IndexOf(baseUrl, StringComparison.OrdinalIgnoreCase) < 0 || await HasPasswordFieldAsync(page))
                    await FH.NavigateAndWaitAsync(page, baseUrl + "/", Globals.GetFirstPageTimeout());
                await FH.StabilizePageAsync(page);
            }
            else if (page.Url.IndexOf("/rps/", StringComparison.OrdinalIgnoreCase) >= 0 || html.IndexOf("/rps/", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                // ---------- iR-ADV: the pages live under /rps ----------
                Globals.iRType = "iR-ADV";
                Globals.HTTPCall = baseUrl + "/rps";
                result = await FormLogonAsync(page, baseUrl + "/", null);
                if (result != "") return result;
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/", Globals.GetFirstPageTimeout());
                await FH.WaitForPageReadyAsync(page);
            }
            else if (PlatformDetector.CheckNCAPlatformTypes(text))
            {
                // ---------- LBP253 family (NCA): m_*.html pages ----------
                Globals.iRType = "LBP253";
                Globals.HTTPCall = baseUrl;
                result = await FormLogonAsync(page, baseUrl + "/", null);
                if (result != "") return result;
                await FH.WaitForPageReadyAsync(page);
            }
            else
            {
                // ---------- Default: the keymanage.cgi family: the form LoginForm, then the portal page ----------
                Globals.iRType = "LBP";
                Globals.HTTPCall = baseUrl;
                result = await FormLogonAsync(page, baseUrl + "/", "LoginForm");
                if (result != "") return result;
                await FH.WaitForPageReadyAsync(page);
            }

            // The page after the login names the model and the serial number.
            html = await FH.GetInnerHTMLAsync(page, 2000);
            text = await PageTextAsync(page);
            Globals.SerialNumber = ReadSerialNumber(text);
            if (PlatformDetector.CheckXPT2(text))
                Globals.CanonPlatform = "XPT2";
            else if (PlatformDetector.CheckNCAPlatformTypes(text) && string.IsNullOrEmpty(Globals.CanonPlatform))
                Globals.CanonPlatform = "NCA";

            string deviceType = await _GetActiveCertificates.GetDeviceTypeAsync(page);
            if (deviceType == "") deviceType = Globals.iRType;

            Logger.Log("Platform: " + Globals.iRType + (string.IsNullOrEmpty(Globals.CanonPlatform) ? "" : " (" + Globals.CanonPlatform + ")") + ", serial number: " + Globals.SerialNumber + ", login method: " + Globals.LoginMethod);
            return deviceType;
        }

        /// <summary>
        /// Logs in through the login form of the current page: formName, or the first form with a
        /// password field when formName is null. Tries the requested method or, for method 0, the
        /// methods the form offers. Returns "" on success (or when there is no login form),
        /// otherwise "-2" or "-3".
        /// </summary>
        private static async Task<string> FormLogonAsync(IPage page, string startUrl, string formName)
        {
            if (formName == null)
                formName = await page.EvaluateAsync<string>(@"() => {
                    for (let i = 0; i < document.forms.length; i++) {
                        const f = document.forms[i];
                        if (f.querySelector('input[type=password]')) {
                            if (!f.getAttribute('name')) f.setAttribute('name', 'SELDARIO_LOGIN_' + i);
                            return f.getAttribute('name');
                        }
                    }
                    return '';
                }");
            else if (!await FH.WaitForFormAsync(page, formName, 5000))
                formName = "";

            // A device without login lands directly on its pages.
            if (string.IsNullOrEmpty(formName))
            {
                Logger.Log("No login form.");
                return "";
            }

            string[] fields = await FieldNamesAsync(page, formName);
            string userField = fields.FirstOrDefault(f => f.Equals("USERNAME", StringComparison.OrdinalIgnoreCase))
                ?? fields.FirstOrDefault(f => IsOneOf(f, "user", "login", "deptid", "dept_id", "uid", "id"));
            string passField = fields.FirstOrDefault(f => f.Equals("PASSWORD", StringComparison.OrdinalIgnoreCase))
                ?? await page.EvaluateAsync<string>("n => { const e = document.forms[n].querySelector('input[type=password]'); return e ? e.name : ''; }", formName);
            string domainField = fields.FirstOrDefault(f => f.IndexOf("domain", StringComparison.OrdinalIgnoreCase) >= 0);

            var methods = new List<int>();
            if (Globals.RequestedLoginMethod != 0)
                methods.Add(Globals.RequestedLoginMethod);
            else if (domainField != null)
                methods.Add(4);
            else if (userField != null)
            {
                methods.Add(1);
                methods.Add(2);
            }
            else
                methods.Add(3);

            int last = methods[methods.Count - 1];
            foreach (int method in methods)
            {
                string user = "", pass = "", domain = "";
                switch (method)
                {
                    case 1: user = Globals.GetUser("Username"); pass = Globals.GetPassword("Password"); break;
                    case 2: user = Globals.GetUser("MfpRuiUser"); pass = Globals.GetPassword("MfpRuiPass"); break;
                    case 3: pass = Globals.GetPassword("LBPRuiPass"); break;
                    case 4: user = Globals.GetUser("LMUser"); pass = Globals.GetPassword("LMPass"); domain = Globals.GetUser("LMDomain"); break;
                    default: Logger.Log("Unknown login method " + method + "."); return "-3";
                }
                // The form must offer what the method needs.
                if ((method == 1 || method == 2 || method == 4) && userField == null) continue;
                if (method == 4 && domainField == null) continue;
                if (method == 2 && string.IsNullOrEmpty(user) && method != last) continue;

                if (!await FH.WaitForFormAsync(page, formName, 1000))
                {
                    await FH.NavigateAndWaitAsync(page, startUrl, Globals.GetFirstPageTimeout());
                    if (!await FH.WaitForFormAsync(page, formName, 5000)) return method == 4 ? "-2" : "-3";
                }

                var values = new Dictionary<string, string>();
                if (userField != null && method != 3) values[userField] = user;
                if (domainField != null && method == 4) values[domainField] = domain;
                values[passField] = pass;

                Logger.Log("Logging in (method " + method + ") ...");
                await FH.FillAndSubmitFormAndWaitAsync(page, formName, values);
                await FH.WaitForPageReadyAsync(page);

                // The login page coming back means the values were refused.
                if (!await page.EvaluateAsync<bool>("n => !!document.forms[n]", formName) && !await HasPasswordFieldAsync(page))
                {
                    Globals.LoginMethod = method;
                    return "";
                }
                Logger.Log("Login refused (method " + method + ").");
                if (method == last) return method == 4 ? "-2" : "-3";
            }
            return Globals.RequestedLoginMethod == 4 ? "-2" : "-3";
        }

        private static bool IsOneOf(string name, params string[] parts)
        {
            string n = name.ToLowerInvariant();
            return parts.Any(p => n == p || n.Contains(p));
        }

        private static async Task<string[]> FieldNamesAsync(IPage page, string formName)
        {
            return await page.EvaluateAsync<string[]>(@"n => {
                const f = document.forms[n];
                if (!f) return [];
                return Array.from(f.elements).filter(e => e.name && e.type !== 'hidden' && e.type !== 'submit' && e.type !== 'button').map(e => e.name);
            }", formName);
        }

        private static async Task<bool> HasPasswordFieldAsync(IPage page)
        {
            try { return await page.EvaluateAsync<bool>("() => !!document.querySelector('input[type=password]')"); }
            catch { return false; }
        }

        private static async Task<string> PageTextAsync(IPage page)
        {
            try { return await page.TitleAsync() + "\n" + await page.EvaluateAsync<string>("() => document.body ? document.body.innerText : ''"); }
            catch { return ""; }
        }

        /// <summary>
        /// The text after "Serial Number" (and its ':') up to the end of that line.
        /// </summary>
        private static string ReadSerialNumber(string text)
        {
            int pos = text.IndexOf("Serial Number", StringComparison.OrdinalIgnoreCase);
            if (pos < 0) return "";
            pos += "Serial Number".Length;
            int end = text.IndexOf('\n', pos);
            string sn = end >= 0 ? text.Substring(pos, end - pos) : text.Substring(pos);
            return sn.Replace(":", "").Replace("\t", " ").Trim();
        }
    }
}
