/*
 * Drives a device's web interface through a Playwright page to make a named certificate the active
 * one for the HTTPS remote interface, for 802.1X EAP-TLS, or both, and then restarts the device.
 * Each device-facing method branches on Globals.iRType and works that family's pages in one of
 * three ways: CSS selectors, form fields, or CGI query strings built by hand, followed by a reload
 * to read the setting back. The three Activate methods run these steps as a fixed chain and stop
 * at the first one that returns false. CheckCertificateExistence always runs first and may
 * substitute a name whose trailing date is one or two days earlier, and every later step uses that
 * name. ControlTLS and ControlEAPTLS record in Globals whether the newer network-settings pages
 * exist (IsPlatform305), and ControlTLS also records whether it turned IPPS printing off; later
 * calls read both flags.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Playwright;
using SELDARIO;

namespace SELDARIO
{
    /// <summary>
    /// Static methods only; this class keeps no state of its own. Shared values live in Globals:
    /// the device family, the base URL in HTTPCall and the platform and IPPS flags. Most page work
    /// goes through FH helpers.
    /// </summary>
    class _ActivateCertificate_PW
    {
        /// <summary>
        /// Runs the HTTPS chain: find the certificate or a one- or two-day-older one, switch
        /// remote-interface TLS off, select the certificate, switch TLS back on, then restart.
        /// Returns true only when every step succeeded. On the first false it returns false without
        /// undoing the steps already done.
        /// </summary>
        public static async Task<bool> ActivateSSLCertificate(IPage page, string certName)
        {
            // result carries each step's outcome forward. It starts false, so a certificate that
            // cannot be found skips the whole chain.
            bool result = false;

            Globals.WriteResult("ActivateSSLCertificate", "checking certificate existence ...");
            // An empty string means that neither the requested name nor either of the two older
            // fallback names was found on the device.
            string usedCertName = await CheckCertificateExistence(page, certName);
            if (usedCertName != "")
            {
                if (usedCertName != certName)
                    Logger.Log("Certificate '" + certName + "' not found. Using older certificate '" + usedCertName + "'.");
                result = true;
            }

            if (result)
            {
                Globals.WriteResult("ActivateSSLCertificate", "disabling TLS ...");
                // The disable call has to come before selection. For some device families it also
                // sets IsPlatform305 and ReenableIPPSPrinting in Globals, and SelectSSLCertificate
                // and the later ControlTLS("1") read those flags.
                result = await ControlTLS(page, "0");
                if (result)
                {
                    Globals.WriteResult("ActivateSSLCertificate", "selecting SSL certificate ...");
                    result = await SelectSSLCertificate(page, usedCertName);
                    if (result)
                    {
                        Globals.WriteResult("ActivateSSLCertificate", "enabling TLS ...");
                        // Besides switching TLS on, this call turns IPPS printing back on if the
                        // disable call above switched it off.
                        result = await ControlTLS(page, "1");
                        if (result)
                        {
                            Globals.WriteResult("ActivateSSLCertificate", "restarting device ...");
                            // The restart runs last, after the binding is in place. Its result is
                            // the method's final answer.
                            result = await DeviceRestart(page);
                            if (result)
                                return true;
                        }
                    }
                }
            }

            return false;
        }


        /// <summary>
        /// Same chain for 802.1X, with no TLS toggle. The certificate is selected for 802.1X,
        /// EAP-TLS is switched on with certLogin as identity and certRadius as the authentication
        /// server name, and then the device restarts.
        /// </summary>
        public static async Task<bool> Activate8021XCertificate(IPage page, string certName, string certLogin, string certRadius)
        {
            bool result = false;

            Globals.WriteResult("Activate8021XCertificate", "checking certificate existence ...");
            string usedCertName = await CheckCertificateExistence(page, certName);
            if (usedCertName != "")
            {
                if (usedCertName != certName)
                    Logger.Log("Certificate '" + certName + "' not found. Using older certificate '" + usedCertName + "'.");
                result = true;
            }

            if (result)
            {
                Globals.WriteResult("Activate8021XCertificate", "selecting 802.1X certificate ...");
                result = await Select8021XCertificate(page, usedCertName);
                if (result)
                {
                    Globals.WriteResult("Activate8021XCertificate", "enabling EAP-TLS ...");
                    // enable is passed as true here. usedCertName is passed as well because the
                    // selector-driven family picks its certificate inside ControlEAPTLS rather
                    // than in Select8021XCertificate.
                    result = await ControlEAPTLS(page, true, certLogin, certRadius, usedCertName);
                    if (result)
                    {
                        Globals.WriteResult("Activate8021XCertificate", "restarting device ...");
                        result = await DeviceRestart(page);
                        if (result)
                            return true;
                    }
                }
            }

            return false;
        }


        /// <summary>
        /// Both chains in one run, with a single existence check and a single restart at the end.
        /// The progress labels reuse the names of the two separate methods.
        /// </summary>
        public static async Task<bool> ActivateSSLAnd8021XCertificate(IPage page, string certName, string certLogin, string certRadius)
        {
            bool result = false;

            Globals.WriteResult("ActivateSSLCertificate", "checking certificate existence ...");
            string usedCertName = await CheckCertificateExistence(page, certName);
            if (usedCertName != "")
            {
                if (usedCertName != certName)
                    Logger.Log("Certificate '" + certName + "' not found. Using older certificate '" + usedCertName + "'.");
                result = true;
            }

            if (result)
            {
                Globals.WriteResult("ActivateSSLCertificate", "disabling TLS ...");
                result = await ControlTLS(page, "0");
                if (result)
                {
                    Globals.WriteResult("ActivateSSLCertificate", "selecting SSL certificate ...");
                    result = await SelectSSLCertificate(page, usedCertName);
                    if (result)
                    {
                        Globals.WriteResult("ActivateSSLCertificate", "enabling TLS ...");
                        // TLS is back on before the 802.1X steps start. A failure in those steps
                        // therefore leaves HTTPS already switched to the new certificate, but no
                        // restart is triggered.
                        result = await ControlTLS(page, "1");
                        if (result)
                        {
                            Globals.WriteResult("Activate8021XCertificate", "selecting 802.1X certificate ...");
                            result = await Select8021XCertificate(page, usedCertName);
                            if (result)
                            {
                                Globals.WriteResult("Activate8021XCertificate", "enabling EAP-TLS ...");
                                result = await ControlEAPTLS(page, true, certLogin, certRadius, usedCertName);
                                if (result)
                                {
                                    Globals.WriteResult("Activate8021XCertificate", "restarting device ...");
                                    result = await DeviceRestart(page);
                                    if (result)
                                        return true;
                                }
                            }
                        }
                    }
                }
            }

            return false;
        }


        /// <summary>
        /// Triggers a restart through the device family's own page flow. Returns true when the page
        /// reached afterwards shows that the device accepted the request.
        /// </summary>
        public static async Task<bool> DeviceRestart(IPage page)
        {
            string htm = "";

            // Each device family restarts through a different page flow. The last else covers
            // every family not matched by the branches before it.
            if (Globals.iRType == "iR-ADV")
            {
                // reboot_click() is a function of the loaded page. It is expected to bring up
                // SUBMIT_FORM, whose Token value is read next.
                await FH.ExecuteLocalJSAsync(page, "reboot_click()");

                // 15000 is passed as the wait limit for the form that reboot_click() brings up.
                await FH.WaitForFormAsync(page, "SUBMIT_FORM", 15000);
                string token = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token", throwOnError: false);
                // With no token the query string is left off entirely. For example, token "ab12"
                // gives "?Token=ab12", while an empty or null token gives "".
                string tokenString = string.IsNullOrEmpty(token) ? "" : ("?Token=" + token);

                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/nauthreboot.cgi" + tokenString);
                await FH.WaitForPageReadyAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000, throwOnError: false);
                // Success is recognised only by the confirmation text in English, German or
                // French. A reply in any other language returns false.
                if (htm.Contains("has been restarted") || htm.Contains("wurde neu gestartet") || htm.Contains("été redémarré"))
                    return true;
            }
            else if (Globals.iRType == "Lexmark")
            {
                // This family is driven through its UI: open the status page, press the header
                // button, then confirm in the popup.
                await FH.ClickElementAsync(page, "#Status-link > a > span");
                await FH.WaitForElementAsync(page, "#Irs > div > div.ir-alerts-container > div.ir-header-button > button > span");
                bool res = await FH.ClickElementAsync(page, "#Irs > div > div.ir-alerts-container > div.ir-header-button > button > span");
                if (res)
                {
                    // A fixed two-second pause lets the popup appear before its confirm button is
                    // clicked. There is no wait-for-element on the popup.
                    await Task.Delay(2000);
                    res = await FH.ClickElementAsync(page, "body > div.popup > div.popup-buttonrow > button.squared.popup-button.popup2.popup-2");
                    // Success here means only that both clicks reported true. The device's reply
                    // page is not read.
                    if (res)
                        return true;
                }
            }
            else if (Globals.iRType == "LBP253")
            {
                // These three platforms restart through restart_device.cgi. Any other platform of
                // this family falls to the service-mode path below.
                if (Globals.CanonPlatform == "NCA33" || Globals.CanonPlatform == "NCA34" || Globals.CanonPlatform == "NCA40")
                {
                    // Restart via restart_device.cgi (async reboot, device reports executed).
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/restart_device.html");
                    // Waiting until the page text mentions restart_device.cgi ensures the form is
                    // loaded before its action is rewritten.
                    await FH.WaitForTextInInnerHtmlAsync(page, "restart_device.cgi");
                    // The first form's action is pointed at /cgi/restart_device.cgi and submitted
                    // directly inside the page. Calling form.submit() does not fire the page's own
                    // submit handlers.
                    await page.EvaluateAsync(@"() => {
                                document.forms[0].action = '/cgi/restart_device.cgi';
                                document.forms[0].submit();
                            }");
                    // The result is whether the browser reaches a URL containing "executed".
                    return await FH.WaitForUrlAsync(page, "executed");
                }
                else
                {
                    // Older LBP253: service mode reboot.
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/servicemode.html");
                    await FH.WaitForPageReadyAsync(page);
                    // The first field is built from a fixed prefix plus the first eight characters
                    // that Globals.ConvertXToIntDate returns for the current local time. The other
                    // three fields come from stored credentials.
                    string password = "*28*" + Globals.ConvertXToIntDate(DateTime.Now.ToString()).Substring(0, 8);
                    string daUser = Globals.GetUser("Username");
                    string daPass = Globals.GetPassword("Password");
                    string smPin = Globals.GetPassword("SMPin");
                    var daten2 = new System.Collections.Generic.Dictionary<string, string>
                    {
                        { "val", password }, { "val2", smPin }, { "val3", daUser }, { "val4", daPass }
                    };
                    // submit: false only fills fname. The restart itself is the separate freboot
                    // form submitted next, so the two steps must run in this order.
                    await FH.FillAndSubmitFormAndWaitAsync(page, "fname", daten2, submit: false);
                    await FH.WaitForPageReadyAsync(page);
                    await FH.SubmitFormAndWaitAsync(page, "freboot");
                    await FH.WaitForPageReadyAsync(page);
                    // Unlike the first branch, throwOnError is true for this read.
                    htm = await FH.GetInnerHTMLAsync(page, 2000, throwOnError: true);
                    // The list includes "login", so landing back on a login page also counts as
                    // success.
                    if (htm.Contains("rebooting") || htm.Contains("login") || htm.Contains("restarting") ||
                        htm.Contains("neu gestartet") || htm.Contains("été redémarré"))
                    {
                        return true;
                    }
                }
            }
            else
            {
                // All remaining families restart with one GET to dsdevctrl.cgi with
                // CONTROL=HARD_RESET. Success is the reply containing the text mainmessage.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/dsdevctrl.cgi?CONTROL=HARD_RESET");
                await FH.StabilizePageAsync(page, throwOnError: true);
                htm = await FH.GetInnerHTMLAsync(page, 2000, throwOnError: true);
                if (htm.Contains("mainmessage"))
                    return true;
            }

            return false;
        }


        /// <summary>
        /// Makes certName the certificate used by the HTTPS remote interface and returns true only
        /// when a re-read of the device page confirms it. If the page already shows the certificate
        /// as active, it returns true without changing anything. Several branches find the
        /// certificate's key ID by string search in the raw HTML, so they depend on the exact
        /// markup around the name.
        /// </summary>
        public static async Task<bool> SelectSSLCertificate(IPage page, string certName)
        {
            // pos and pos2 are reused as cursors into the HTML. certState holds a per-certificate
            // bit field, and bit 1 is the only bit this method tests.
            int pos = 0, pos2 = 0, certState = 0;
            string certKey = "", javaCall = "", htm = "";

            if (Globals.iRType == "Lexmark")
            {
                await FH.ClickElementAsync(page, "#Settings-Network-link > a > span");
                await FH.WaitForElementAsync(page, "#BasicNetwork > div > div.panel-header > div");
                await FH.ClickElementAsync(page, "#BasicNetwork > div > div.panel-header > div");
                await FH.WaitForElementAsync(page, "#HttpFtp > div > div.panel-header > div");
                await FH.ClickElementAsync(page, "#HttpFtp > div > div.panel-header > div");
                await Task.Delay(1000);

                // The checkbox is ticked only when the base URL is plain http. Over https it is
                // left as it is.
                if (!Globals.HTTPCall.Contains("https"))
                    await FH.SetCheckboxValueAsync(page, "#setting_25461", true);
                await FH.SetElementValueAsync(page, "#setting_CERT_IP_HTTPS_SELDEVCERT", certName);
                await Task.Delay(1000);
                // Saving must happen before the read-back. The selected option is then parsed from
                // the refreshed HTML, not taken from the control.
                await FH.ClickElementAsync(page, "#HttpFtp > div > div.panel-contents.setting-contents > div > div > button.squared.setting-save");
                await FH.StabilizePageAsync(page);
                string html = await FH.GetInnerHTMLAsync(page, 2000);
                string certNameTls = Globals.GetLexmarkSelectedOption(html, "setting_CERT_IP_HTTPS_SELDEVCERT");
                if (certNameTls == certName)
                    return true;
            }
            else if (Globals.iRType == "iR-ADV")
            {
                // IsPlatform305 is set earlier in the chain by ControlTLS or ControlEAPTLS. These
                // newer pages live under the base URL with "/rps" removed.
                if (Globals.IsPlatform305)
                {
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall.Replace("/rps", "") + "/NetworkSettings/page/?Flag=Init_Data&PageFlag=c_sslm.tpl&FuncTypeFlag=TLSSetting_Page&Dummy=" + Globals.GetDummy());
                    await FH.WaitForPageReadyAsync(page);
                    await FH.ExecuteLocalJSAsync(page, "GoDefaultKeyPage()");
                    await FH.StabilizePageAsync(page);
                    htm = await FH.GetInnerHTMLAsync(page, 2000);
                    // Math.Max maps a missing name (-1) to 0, and 0 is then treated as not found.
                    // A certificate entry in the markup ends like ,\'STATE\');">NAME<, so the text
                    // from after the last ,\' up to the > starts with the state number.
                    pos2 = Math.Max(htm.IndexOf(">" + certName + "<", StringComparison.Ordinal), 0);
                    pos = pos2 > 0 ? htm.LastIndexOf(",\\'", pos2, StringComparison.Ordinal) : -1;
                    // Adding 3 skips the three characters ,\' . When LastIndexOf found nothing,
                    // pos becomes 2, and the check below rejects it.
                    pos += 3;
                    if ((pos2 > 0) && (pos >= 3))
                    {
                        certState = Globals.ValInt(htm.Substring(pos, pos2 - pos));
                        // Example: state 17 is 16 + 1, so bit 1 is set and the certificate is
                        // already the SSL default. State 0 or 16 is not.
                        if ((certState & 1) == 1)
                            return true;
                    }
                    // Looks for the entry in one of the two states that lack bit 1, 0 or 16, with
                    // the state digits directly before the closing markup.
                    pos2 = Math.Max(htm.IndexOf("0\\');\">" + certName + "<", StringComparison.Ordinal), 0);
                    if (pos2 == 0)
                        pos2 = Math.Max(htm.IndexOf("16\\');\">" + certName + "<", StringComparison.Ordinal), 0);
                    if (pos2 > 0)
                    {
                        // The key ID sits after the eight-character marker \'1\',\' . For example,
                        // the text \'1\',\'KEY\',\'0\');">NAME< yields KEY once the substring is
                        // cut at its first backslash below.
                        pos = htm.LastIndexOf("\\'1\\',\\'", pos2, StringComparison.Ordinal);
                        pos += 8;
                        certKey = htm.Substring(pos, pos2 - pos);
                        pos2 = Math.Max(certKey.IndexOf("\\", StringComparison.Ordinal), 0);
                        certKey = (pos2 > 0) ? certKey.Substring(0, pos2) : certKey;
                        // The key ID at the start of a line marks the script line for that key.
                        // The nearest "(" before it and the first ")" after that bound an argument
                        // list, which is appended to DefaultKeyExec and run as a javascript: call.
                        pos = Math.Max(htm.IndexOf("\n" + certKey, StringComparison.Ordinal), 0);
                        if (pos > 0)
                        {
                            pos = htm.LastIndexOf("(", pos, StringComparison.Ordinal);
                            pos2 = pos >= 0 ? Math.Max(htm.IndexOf(")", pos, StringComparison.Ordinal), 0) : 0;
                            javaCall = ((pos >= 0) && (pos2 >= pos)) ? "javascript:DefaultKeyExec" + htm.Substring(pos, pos2 - pos + 1) + ";" : "";
                            await FH.ExecuteLocalJSAsync(page, javaCall);
                            await FH.WaitForPageReadyAsync(page);
                            htm = await FH.GetInnerHTMLAsync(page, 2000);
                            // After the call the entry is expected in state 1 or 17, which is the
                            // earlier state 0 or 16 with bit 1 added.
                            pos2 = Math.Max(htm.IndexOf("1\\');\">" + certName + "<", StringComparison.Ordinal), 0);
                            if (pos2 == 0)
                                pos2 = Math.Max(htm.IndexOf("17\\');\">" + certName + "<", StringComparison.Ordinal), 0);
                            pos = pos2 > 0 ? htm.LastIndexOf(",\\'", pos2, StringComparison.Ordinal) : -1;
                            pos += 3;
                            if ((pos2 > 0) && (pos >= 3))
                            {
                                // Only the three characters after ,\' are handed to ValInt. That
                                // covers a one- or two-digit state followed by a backslash, such
                                // as 17\ or 1\'.
                                certState = Globals.ValInt(htm.Substring(pos, 3));
                                if ((certState & 1) == 1)
                                    return true;
                            }
                        }
                    }
                    return false;
                }

                // Older pages: the key list behind the SSL page is fetched as a CGI query, with a
                // fresh Globals.GetDummy value on each request.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?Flag=KeyList_Data&PageFlag=c_ssls.tpl&disp=&Dummy=" + Globals.GetDummy());
                await FH.WaitForPageReadyAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                pos2 = Math.Max(htm.IndexOf(">" + certName + "<", StringComparison.Ordinal), 0);
                pos = pos2 > 0 ? htm.LastIndexOf(",\\'", pos2, StringComparison.Ordinal) : -1;
                pos += 3;
                if ((pos2 > 0) && (pos >= 3))
                {
                    certState = Globals.ValInt(htm.Substring(pos, pos2 - pos));
                    if ((certState & 1) == 1)
                        return true;
                }

                pos2 = Math.Max(htm.IndexOf(">" + certName + "<", StringComparison.Ordinal), 0);
                if (pos2 > 0)
                {
                    // Same marker as on the newer pages: the key ID follows \'1\',\' and ends at
                    // the next backslash.
                    pos = htm.LastIndexOf("\\'1\\',\\'", pos2, StringComparison.Ordinal);
                    pos += 8;
                }
                certKey = htm.Substring(pos, pos2 - pos);
                pos2 = Math.Max(certKey.IndexOf("\\", StringComparison.Ordinal), 0);
                certKey = pos2 > 0 ? certKey.Substring(0, pos2) : certKey;
                // The KeyDflt_Data request uses DefaultId=1, matching the bit 1 checked before and
                // after it. Both KeyCertId and DfltKeyId carry the key ID, which is why Replace
                // fills every #CertKey# placeholder.
                string data = "Flag=KeyDflt_Data&PageFlag=c_keyb.tpl&FuncTypeFlag=&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=KeyList_Data&CoreNXPage=c_ssls.tpl&CoreIncPartPg=c_ssls.tpl&disp=&Dummy=" + Globals.GetDummy() + "&KeyCertId=#CertKey#&DefaultId=1&CertFlag=1&KeyStatus=0&KeyUsage=0&StoreType=&DfltKeyId=#CertKey#&FuncPecId=0&KeyNXAction=.%2Fcdkeycert.cgi&KeyNXFlag=KeyList_Data&KeyNXPage=c_ssls.tpl";
                data = data.Replace("#CertKey#", certKey);
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data);
                await FH.StabilizePageAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                // Re-read after the change. Only a state with bit 1 set counts as success.
                pos2 = Math.Max(htm.IndexOf(">" + certName + "<", StringComparison.Ordinal), 0);
                pos = pos2 > 0 ? htm.LastIndexOf(",\\'", pos2, StringComparison.Ordinal) : -1;
                pos += 3;
                if ((pos2 > 0) && (pos >= 3))
                {
                    certState = Globals.ValInt(htm.Substring(pos, pos2 - pos));
                    if ((certState & 1) == 1)
                        return true;
                }
            }
            else if (Globals.iRType == "LBP253")
            {
                // This family lists keys on an SSL edit page. The key index is the single
                // character right after keyRegist( (10 characters long) or viewProp( (9
                // characters) that follows the name.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_network_ssl_edit.html");
                await FH.WaitForUrlAsync(page, "ssl_edit.html");
                await FH.WaitForPageReadyAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                pos = htm.IndexOf(">" + certName + "<");
                // keyRegist( after the name is searched first. If it is present, the page's own
                // function is called with the index.
                if (pos > 0) pos = htm.IndexOf("keyRegist(", pos);
                if (pos > 0)
                {
                    pos = pos + 10;
                    certKey = htm.Substring(pos, 1);
                    await FH.ExecuteLocalJSAsync(page, "keyRegist(" + certKey + ")");
                }
                else
                {
                    pos = htm.IndexOf(">" + certName + "<");
                    if (pos > 0) pos = htm.IndexOf("viewProp(", pos);
                    if (pos > 0)
                    {
                        certKey = htm.Substring(pos + 9, 1);
                        // Otherwise the index is turned into a letter and appended to #2100. Since
                        // 64 + 1 is 'A', viewProp(2 selects #2100B, and then the form is
                        // submitted.
                        await FH.ClickElementAsync(page, "#2100" + ((char)(64 + Globals.ValInt(certKey))));
                        await FH.SubmitFormAndWaitAsync(page, "mNetworkSslEdit");
                    }
                }
                // Both paths end on a URL containing ssl.html before the edit page is reloaded for
                // the check.
                await FH.WaitForUrlAsync(page, "ssl.html");
                await FH.WaitForPageReadyAsync(page);

                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_network_ssl_edit.html");
                await FH.WaitForUrlAsync(page, "ssl_edit.html");
                await FH.WaitForPageReadyAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                pos = htm.IndexOf(">" + certName + "<");
                // The check reads the three characters after the first [ following the name. "ssl"
                // or "tls", in any letter case, means the certificate is bound.
                if (pos > 0) pos = htm.IndexOf("[", pos);
                htm = htm.Substring(pos + 1, 3);
                if ((htm.ToLower() == "ssl") || (htm.ToLower() == "tls"))
                    return true;
            }
            else
            {
                // The remaining families list keys in a script on keymanage.cgi, where an entry
                // 'NAME',1 counts as the SSL binding already being set.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi");
                await FH.WaitForPageReadyAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                if (htm.Contains("'" + certName + "',1"))
                    return true;

                pos2 = htm.IndexOf("'" + certName + "',");
                if (pos2 > 0)
                {
                    // The key's ID is taken from the nearest disp_KeyInfo( call before the name
                    // via GetStringBetween. It is sent as KeyID in a GO_KEYSETUSE_SSL request.
                    pos = htm.LastIndexOf("disp_KeyInfo", pos2);
                    if (pos > 0)
                    {
                        string partString = htm.Substring(pos, pos2 - pos);
                        string id = Globals.GetStringBetween(partString, "disp_KeyInfo(", ",", 1);
                        await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/netssl.cgi?Action=GO_KEYSETUSE_SSL&KeyID=" + id);
                        await FH.WaitForTextInInnerHtmlAsync(page, "disp_KeyInfo(");
                        htm = await FH.GetInnerHTMLAsync(page, 2000);
                        // After the change, success means only that the name appears somewhere on
                        // the resulting page.
                        if (htm.Contains(certName))
                            return true;
                    }
                }
            }

            return false;
        }


        /// <summary>
        /// Counterpart of SelectSSLCertificate for 802.1X. It uses the same page parsing per
        /// family, but tests bit 16 and targets the 802.1X pages. It does not read IsPlatform305,
        /// so one path serves both page generations.
        /// </summary>
        public static async Task<bool> Select8021XCertificate(IPage page, string certName)
        {
            int pos = 0, pos2 = 0, certState = 0;
            string certKey = "", htm = "";
            if (Globals.iRType == "Lexmark")
            {
                // Nothing to do for this family: its certificate is chosen together with the
                // 802.1X settings in ControlEAPTLS.
                return true;
            }
            else if (Globals.iRType == "iR-ADV")
            {
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?Flag=KeyList_Data&PageFlag=c_ssls.tpl&disp=&Dummy=" + Globals.GetDummy());
                // The token must be read from this page now, because it is appended as &Token= to
                // the KeyDflt_Data request further down.
                await FH.WaitForFormAsync(page, "SUBMIT_FORM", 15000);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                string token = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token", throwOnError: false);
                string tokenString = string.IsNullOrEmpty(token) ? "" : ("&Token=" + token);
                pos2 = Math.Max(htm.IndexOf(">" + certName + "<", StringComparison.Ordinal), 0);
                pos = pos2 > 0 ? htm.LastIndexOf(",\\'", pos2, StringComparison.Ordinal) : -1;
                pos += 3;
                if ((pos2 > 0) && (pos >= 3))
                {
                    certState = Globals.ValInt(htm.Substring(pos, pos2 - pos));
                    // Bit 16 marks 802.1X use. For example, state 17 or 16 passes; state 1 or 0
                    // does not.
                    if ((certState & 16) == 16)
                        return true;
                }

                pos2 = Math.Max(htm.IndexOf(">" + certName + "<", StringComparison.Ordinal), 0);
                if (pos2 > 0)
                {
                    pos = htm.LastIndexOf("\\'1\\',\\'", pos2, StringComparison.Ordinal);
                    pos += 8;
                }
                certKey = htm.Substring(pos, pos2 - pos);
                pos2 = Math.Max(certKey.IndexOf("\\", StringComparison.Ordinal), 0);
                certKey = pos2 > 0 ? certKey.Substring(0, pos2) : certKey;
                // DefaultId=16 and the c_ieeek.tpl page names target the 802.1X binding.
                // Ieee8021xUse and TlsUse go out as 0 in this query; ControlEAPTLS, which runs
                // next in the chain, sets them.
                string data = "Ieee8021xUse=0&TlsUse=0&AutuSrvConf=&AutuSrvName=&TtlsUse=0&TtlsMschapv2Use=1&TtlsPapUse=0&PeapUse=0&Flag=KeyDflt_Data&PageFlag=c_keyb.tpl&FuncTypeFlag=Main_Page&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=KeyList_Data&CoreNXPage=c_ieeek.tpl&CoreIncPartPg=c_ieeek.tpl&disp=&Dummy=" + Globals.GetDummy() + "&KeyCertId=#CertKey#&DefaultId=16&CertFlag=1&KeyStatus=0&KeyUsage=0&StoreType=&DfltKeyId=#CertKey#&FuncPecId=0&KeyNXAction=.%2Fcdkeycert.cgi&KeyNXFlag=KeyList_Data&KeyNXPage=c_ieeek.tpl" + tokenString;                
                data = data.Replace("#CertKey#", certKey);
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data);
                await FH.StabilizePageAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                pos2 = Math.Max(htm.IndexOf(">" + certName + "<", StringComparison.Ordinal), 0);
                pos = pos2 > 0 ? htm.LastIndexOf(",\\'", pos2, StringComparison.Ordinal) : -1;
                pos += 3;
                if ((pos2 > 0) && (pos >= 3))
                {
                    certState = Globals.ValInt(htm.Substring(pos, pos2 - pos));
                    if ((certState & 16) == 16)
                        return true;
                }
            }
            else if (Globals.iRType == "LBP253")
            {
                // Same index extraction as the SSL branch, here on the 802.1X key page with form
                // mNetworkIeee802EditKey.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_network_ieee802_edit_key.html");
                await FH.WaitForUrlAsync(page, "m_network_ieee802_edit_key.html");
                await FH.WaitForPageReadyAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                pos = htm.IndexOf(">" + certName + "<");
                if (pos > 0) pos = htm.IndexOf("keyRegist(", pos);
                if (pos > 0)
                {
                    pos = pos + 10;
                    certKey = htm.Substring(pos, 1);
                    await FH.ExecuteLocalJSAsync(page, "keyRegist(" + certKey + ")");
                }
                else
                {
                    pos = htm.IndexOf(">" + certName + "<");
                    if (pos > 0) pos = htm.IndexOf("viewProp(", pos);
                    if (pos > 0)
                    {
                        certKey = htm.Substring(pos + 9, 1);
                        await FH.ClickElementAsync(page, "#2100" + ((char)(64 + Globals.ValInt(certKey))));
                        await FH.SubmitFormAndWaitAsync(page, "mNetworkIeee802EditKey");
                    }
                }
                // Success means only that the name shows on the page reached after the change.
                await FH.WaitForUrlAsync(page, "edit.html");
                await FH.WaitForPageReadyAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                if (htm.Contains(certName))
                    return true;
            }
            else
            {
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi");
                await FH.WaitForPageReadyAsync(page);
                htm = await FH.GetInnerHTMLAsync(page, 2000);
                // Here an entry 'NAME',16 in the same keymanage.cgi script counts as the 802.1X
                // binding already being set.
                if (htm.Contains("'" + certName + "',16"))
                    return true;

                pos2 = htm.IndexOf("'" + certName + "',");
                if (pos2 > 0)
                {
                    pos = htm.LastIndexOf("disp_KeyInfo", pos2);
                    if (pos > 0)
                    {
                        string partString = htm.Substring(pos, pos2 - pos);
                        string id = Globals.GetStringBetween(partString, "disp_KeyInfo(", ",", 1);
                        // GO_KEYSETUSE_IEEE on ieee802xedit.cgi binds the key identified by its
                        // disp_KeyInfo ID.
                        await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/ieee802xedit.cgi?Action=GO_KEYSETUSE_IEEE&KeyID=" + id);
                        await FH.WaitForTextInInnerHtmlAsync(page, "disp_KeyInfo(");
                        htm = await FH.GetInnerHTMLAsync(page, 2000);
                        if (htm.Contains(certName))
                            return true;
                    }
                }
            }

            return false;
        }


        /// <summary>
        /// Switches 802.1X with EAP-TLS on or off. When enabling, it fills the identity and, if
        /// certRadius is non-empty, server verification with that name. Returns true when the
        /// re-read switch state equals enable. Only the selector-driven branch uses certName,
        /// because that branch selects the certificate here.
        /// </summary>
        public static async Task<bool> ControlEAPTLS(IPage page, bool enable, string certLogin, string certRadius, string certName)
        {
            if (Globals.iRType == "iR-ADV")
            {
                Logger.Log("Checking platform ...");
                string url = Globals.HTTPCall.Replace("/rps", "") + "/NetworkSettings/page/";
                await FH.NavigateAndWaitAsync(page, url);
                await FH.WaitForPageReadyAsync(page);
                string html = await FH.GetHTMLAsync(page);
                // Probing NetworkSettings/page/ decides which page set the device has. A 404 text
                // means the older CGI pages; anything else sets IsPlatform305, which later calls
                // also see.
                if (html.Contains("HTTP 404"))
                {
                    Logger.Log("Platform < 305.");
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdieee8021x.cgi?Flag=Init_Data&PageFlag=c_ieee.tpl&FuncTypeFlag=Main_Page&Dummy=" + Globals.GetDummy());
                }
                else
                {
                    Logger.Log("Platform => 305.");
                    Globals.IsPlatform305 = true;
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall.Replace("/rps", "") + "/NetworkSettings/page/?Flag=Init_Data&PageFlag=c_ieee.tpl&FuncTypeFlag=Main_Page&Dummy=" + Globals.GetDummy());
                }
                await FH.WaitForPageReadyAsync(page);

                // All field writes pass throwOnError: false, so the read-back at the end is what
                // decides the result.
                await FH.SetCheckboxValueAsync(page, "PROP_FORM", "Ieee8021xUse", enable, throwOnError: false);
                if (enable)
                {
                    await FH.SetFormFieldValueAsync(page, "PROP_FORM", "Identity", certLogin, throwOnError: false);
                    await FH.SetCheckboxValueAsync(page, "PROP_FORM", "TlsUse", enable, throwOnError: false);
                    // Server verification is switched on only when a server name was given. An
                    // empty or null certRadius leaves those fields untouched.
                    if (!string.IsNullOrEmpty(certRadius))
                    {
                        await FH.SetCheckboxValueAsync(page, "PROP_FORM", "AuthServerCertVerify", true, throwOnError: false);
                        await FH.SetCheckboxValueAsync(page, "PROP_FORM", "AuthServerConf", true, throwOnError: false);
                        await FH.SetFormFieldValueAsync(page, "PROP_FORM", "AuthServerName", certRadius, throwOnError: false);
                    }
                }
                await Task.Delay(1000);
                // ok_click() is called inside the page to submit the form. Fixed one-second pauses
                // come before and after it.
                await FH.ExecuteLocalJSAsync(page, "ok_click()");

                await Task.Delay(1000);
                await FH.WaitForPageReadyAsync(page);
                // The same page type as above is reloaded, chosen by the platform flag.
                if (!Globals.IsPlatform305)
                {
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdieee8021x.cgi?Flag=Init_Data&PageFlag=c_ieee.tpl&FuncTypeFlag=Main_Page&Dummy=" + Globals.GetDummy());
                }
                else
                {
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall.Replace("/rps", "") + "/NetworkSettings/page/?Flag=Init_Data&PageFlag=c_ieee.tpl&FuncTypeFlag=Main_Page&Dummy=" + Globals.GetDummy());
                }
                await FH.WaitForPageReadyAsync(page);
                string res = await FH.GetFormFieldValueAsync(page, "PROP_FORM", "Ieee8021xUse", throwOnError: false);
                // The field is compared as the text "true" or "false". Any other value returns
                // false.
                if (((res == "true") & enable) || ((res == "false") && (!enable)))
                    return true;
            }
            else if (Globals.iRType == "Lexmark")
            {
                // This family is driven by clicking panels open. setting_25385 receives the login,
                // the select receives the certificate name, and two checkboxes are ticked before
                // saving.
                await FH.ClickElementAsync(page, "#Settings-Network-link > a > span");
                await FH.WaitForElementAsync(page, "#BasicNetwork > div > div.panel-header > div");
                await FH.ClickElementAsync(page, "#BasicNetwork > div > div.panel-header > div");
                await FH.WaitForElementAsync(page, "#\\38 021x > div > div.panel-header > span");
                await FH.ClickElementAsync(page, "#\\38 021x > div > div.panel-header > span");
                await Task.Delay(1000);
                await FH.WaitForElementAsync(page, "#setting_25385");
                await FH.SetElementValueAsync(page, "#setting_25385", certLogin);
                await FH.SetElementValueAsync(page, "#setting_SEC_8021X_SELECTED_DEVCERT", certName);
                await FH.SetCheckboxValueAsync(page, "#setting_25384", true);
                await FH.SetCheckboxValueAsync(page, "#setting_25392", true);
                await Task.Delay(1000);
                await FH.ClickElementAsync(page, "#\\38 021x > div > div.panel-contents.setting-contents > div > div > button.squared.setting-save > span");

                await FH.StabilizePageAsync(page);
                string html = await FH.GetInnerHTMLAsync(page, 2000);
                // Success requires both that the saved selected certificate equals certName and
                // that the setting_25384 checkbox equals enable.
                string certName802 = Globals.GetLexmarkSelectedOption(html, "setting_SEC_8021X_SELECTED_DEVCERT");
                bool activated = await FH.GetCheckboxValueAsync(page, "#setting_25384");
                if ((certName802 == certName) && (activated == enable))
                    return true;
            }
            else
            {
                if (Globals.iRType == "LBP253")
                {
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_network_ieee802_edit.html");
                    await FH.WaitForPageReadyAsync(page);
                    // i2000B is the checkbox the result is judged on. The other fields are written
                    // only when enabling.
                    await FH.SetCheckboxValueAsync(page, "mNetworkIeee802Edit", "i2000B", enable, throwOnError: false);
                    if (enable)
                    {
                        // Each checkbox is followed by a call to one of the page's functions and a
                        // one-second pause before the next field is written.
                        await FH.ExecuteLocalJSAsync(page, "allcheck()");
                        await Task.Delay(1000);
                        await FH.SetFormFieldValueAsync(page, "mNetworkIeee802Edit", "i2012", certLogin, throwOnError: false);
                        await FH.SetCheckboxValueAsync(page, "mNetworkIeee802Edit", "i2020B", true, throwOnError: false);
                        await FH.ExecuteLocalJSAsync(page, "tlscheck()");
                        await Task.Delay(1000);
                        if (!string.IsNullOrEmpty(certRadius))
                        {
                            await FH.SetCheckboxValueAsync(page, "mNetworkIeee802Edit", "i2130B", true, throwOnError: false);
                            await FH.ExecuteLocalJSAsync(page, "verrifycertcheck()");
                            await Task.Delay(1000);
                            await FH.SetFormFieldValueAsync(page, "mNetworkIeee802Edit", "i2142", certRadius, throwOnError: false);
                        }
                    }
                    // After submitting, the edit page is loaded again so the checkbox is read from
                    // a fresh page, not from the edited form.
                    await FH.SubmitFormAndWaitAsync(page, "mNetworkIeee802Edit");
                    await FH.WaitForPageReadyAsync(page);

                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_network_ieee802_edit.html");
                    await FH.WaitForPageReadyAsync(page);
                    bool activated = await FH.GetCheckboxValueAsync(page, "mNetworkIeee802Edit", "i2000B", throwOnError: false);
                    if (activated == enable)
                        return true;
                }
                else
                {
                    // The remaining families take one GET with fixed values: TLS on, TTLS and PEAP
                    // off, and IEEE802XUse set from enable. This branch does not use certRadius or
                    // certName.
                    string data = "Action=SET_IEEE&IEEE802XUse=$ENABLE$&TLSUse=1&TTLSUse=0&TTLSPro=0&PEAPUse=0&TTLSUseId=0&dispIEEEUse=on&XLoginName=$LOGIN$&dispTLSUse=on&ttlsProtocol=0";
                    string enableString = enable ? "1" : "0";
                    data = data.Replace("$ENABLE$", enableString);
                    // The login is percent-encoded because it goes into a URL. For example, "a b"
                    // becomes "a%20b".
                    data = data.Replace("$LOGIN$", Uri.EscapeDataString(certLogin));
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/ieee802xedit.cgi?" + data);
                    await FH.WaitForPageReadyAsync(page);
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/ieee802xedit.cgi");
                    // The state is read from dispIEEEUse in form config_data after reloading
                    // ieee802xedit.cgi without parameters.
                    bool activated = await FH.GetCheckboxValueAsync(page, "config_data", "dispIEEEUse", throwOnError: false);
                    if (activated == enable)
                        return true;
                }
            }

            return false;
        }


        /// <summary>
        /// Switches TLS for the remote web interface. enable is the string "0" or "1"; it is
        /// written into queries and compared with form values as text. force affects only the
        /// platform skip in one branch. Some paths return true without changing TLS, as noted at
        /// each branch.
        /// </summary>
        public static async Task<bool> ControlTLS(IPage page, string enable, bool force = false)
        {
            string myData = "";
            // Returns true at once; no TLS change is made for this family.
            if (Globals.iRType == "Lexmark")
                return true;
            else if (Globals.iRType == "iR-ADV")
            {
                // Special case for imageRunner: disable: check platform and IPPS printing
                if (enable == "0")
                {
                    Logger.Log("Checkin platform ...");
                    // Unlike the probe in ControlEAPTLS, this URL ends in "?". A 404 text again
                    // means the older pages.
                    string url = Globals.HTTPCall.Replace("/rps", "") + "/NetworkSettings/page/?";
                    await FH.NavigateAndWaitAsync(page, url);
                    await FH.WaitForPageReadyAsync(page);
                    string html = await FH.GetHTMLAsync(page);
                    if (html.Contains("HTTP 404"))
                    {
                        Logger.Log("Platform < 305. => Checking IPPS printing...");
                        await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdntcp.cgi?Flag=Init_Data&PageFlag=c_nipp.tpl&FuncTypeFlag=Ipp_Page&Dummy=" + Globals.GetDummy());
                        await FH.WaitForPageReadyAsync(page);
                        // IPPS counts as on only when both IPP_ON and IppSslUse read "1".
                        string ippOn = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "IPP_ON", throwOnError: false);
                        string ippSslUse = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "IppSslUse", throwOnError: false);
                        if ((ippOn == "1") && (ippSslUse == "1"))
                        {
                            // This flag is set before the switch so that ControlTLS("1") later in
                            // the chain turns IPPS back on. This method never clears it.
                            Globals.ReenableIPPSPrinting = true;
                            Logger.Log("Disabling IPPS printing ...");
                            string ippToken = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "TOKEN", throwOnError: false);
                            string ippUseAuth = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "IppAuthUse", throwOnError: false);
                            string ippUser = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "IppAuthUsrName", throwOnError: false);
                            // The IPP form is re-posted with its current auth setting, user name
                            // and token, but with IppSslUse=0; the password field is sent empty.
                            myData = "IPP_ON=1&IppAuthUse=#IPPUSEAUTH#&IppAuthUsrName=#IPPUSER#&IppAuthPasswd=&IppAuthPasswd_Chk=0&IppSslUse=0&Flag=Exec_Data&PageFlag=c_d_body.tpl&FuncTypeFlag=Ipp_Page&CoreNXAction=.%2Fcdntcp.cgi&CoreNXPage=c_nipp.tpl&disp=&Dummy=" + Globals.GetDummy() + "&Token=#TOKEN#";
                            myData = myData.Replace("#IPPUSEAUTH#", ippUseAuth);
                            myData = myData.Replace("#IPPUSER#", ippUser);
                            myData = myData.Replace("#TOKEN#", ippToken);
                            await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdntcp.cgi?" + myData);
                            await FH.WaitForPageReadyAsync(page);
                            await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdntcp.cgi?Flag=Init_Data&PageFlag=c_nipp.tpl&FuncTypeFlag=Ipp_Page&Dummy=" + Globals.GetDummy());
                            await FH.WaitForPageReadyAsync(page);
                            // The change is verified by reloading. If IppSslUse is not "0", the
                            // whole TLS switch is abandoned with false.
                            if (await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "IppSslUse", throwOnError: false) == "0")
                            {
                                Logger.Log("Successfully disabled IPPS printing.");
                            }
                            else
                            {
                                Logger.Log("Could not disable IPPS printing.");
                                return false;
                            }
                        }
                        else
                        {
                            Logger.Log("IPPS printing is off.");
                        }
                    }
                    else
                    {
                        Logger.Log("Platform >= 305.");
                        // On the newer pages the method stops here with true: a disable request
                        // touches neither IPPS nor the remote-interface TLS setting.
                        Globals.IsPlatform305 = true;
                        return true;
                    }
                }

                // Special case for imageRunner: enable: check if IPPS printing must be renabled
                if ((enable == "1") && Globals.ReenableIPPSPrinting)
                {
                    Logger.Log("Reenabling IPP printing...");
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdntcp.cgi?Flag=Init_Data&PageFlag=c_nipp.tpl&FuncTypeFlag=Ipp_Page&Dummy=" + Globals.GetDummy());
                    await FH.WaitForPageReadyAsync(page);
                    string ippToken = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "TOKEN", throwOnError: false);
                    string ippUseAuth = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "IppAuthUse", throwOnError: false);
                    string ippUser = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "IppAuthUsrName", throwOnError: false);
                    // Same request as on the disable path but with IppSslUse=1. Success needs both
                    // IPP_ON and IppSslUse back at "1".
                    myData = "IPP_ON=1&IppAuthUse=#IPPUSEAUTH#&IppAuthUsrName=#IPPUSER#&IppAuthPasswd=&IppAuthPasswd_Chk=0&IppSslUse=1&Flag=Exec_Data&PageFlag=c_d_body.tpl&FuncTypeFlag=Ipp_Page&CoreNXAction=.%2Fcdntcp.cgi&CoreNXPage=c_nipp.tpl&disp=&Dummy=" + Globals.GetDummy() + "&Token=#TOKEN#";
                    myData = myData.Replace("#IPPUSEAUTH#", ippUseAuth);
                    myData = myData.Replace("#IPPUSER#", ippUser);
                    myData = myData.Replace("#TOKEN#", ippToken);
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdntcp.cgi?" + myData);
                    await FH.WaitForPageReadyAsync(page);
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdntcp.cgi?Flag=Init_Data&PageFlag=c_nipp.tpl&FuncTypeFlag=Ipp_Page&Dummy=" + Globals.GetDummy());
                    await FH.WaitForPageReadyAsync(page);
                    string ippOn = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "IPP_ON", throwOnError: false);
                    string ippSslUse = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "IppSslUse", throwOnError: false);
                    if ((ippOn == "1") && (ippSslUse == "1"))
                    {
                        Logger.Log("Successfully reenabled IPPS printing.");
                    }
                    else
                    {
                        Logger.Log("Could not reenable IPPS printing.");
                        return false;
                    }
                }

                // TLS setting
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cadinf1.cgi?Flag=Init_Data&PageFlag=c_cfrui.tpl&FuncTypeFlag=SetRui_Page");
                await FH.WaitForPageReadyAsync(page);
                // The token from the cadinf1.cgi page goes into the change request. With no token,
                // nothing is added.
                string token = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token", throwOnError: false);
                string tokenString = string.IsNullOrEmpty(token) ? "" : ("&Token=" + token);
                // #TOKENSTRING# sits right after disp=, so token "ab12" yields disp=&Token=ab12:
                // an empty disp followed by a separate Token parameter.
                myData = "RuiSSL=#Enable#&RefPrint=&Flag=Exec_Data&FuncTypeFlag=SetRui_Page&PageFlag=c_d_body.tpl&CoreNXAction=.%2Fcadinf1.cgi&CoreNXFlag=Init_Data&CoreNXPage=c_cfrui.tpl&disp=#TOKENSTRING#&Dummy=" + Globals.GetDummy();
                myData = myData.Replace("#Enable#", enable);
                myData = myData.Replace("#TOKENSTRING#", tokenString);
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cadinf1.cgi?" + myData);
                await FH.WaitForPageReadyAsync(page);
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cadinf1.cgi?Flag=Init_Data&PageFlag=c_cfrui.tpl&FuncTypeFlag=SetRui_Page");
                await FH.WaitForPageReadyAsync(page);
                // The result is whether RuiSSL now reads exactly the requested "0" or "1".
                string result = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "RuiSSL", throwOnError: false);
                if (result == enable)
                    return true;
            }
            else
            {
                if (Globals.iRType == "LBP253")
                {
                    // On these three platforms a disable request is skipped and reported as
                    // success unless force is true. Enable requests always go through.
                    if ((new[] { "NCA33", "NCA34", "NCA40" }).Contains(Globals.CanonPlatform) && (enable == "0") && !force)
                    {
                        Logger.Log("Platform >= NCA3.3.");
                        return true;
                    }
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_rui_edit.html");
                    await FH.WaitForPageReadyAsync(page);
                    // The checkbox is addressed with a null form name and throwOnError: true,
                    // unlike the field writes in the other branches.
                    await FH.SetCheckboxValueAsync(page, null, "i2010B", enable == "1", throwOnError: true);
                    await FH.ExecuteLocalJSAsync(page, "allcheck()");
                    await FH.SubmitFormAndWaitAsync(page, "mSecurityRuiEdit");
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_rui_edit.html");
                    await FH.WaitForPageReadyAsync(page);
                    bool res = await FH.GetCheckboxValueAsync(page, null, "i2010B", throwOnError: true);
                    // The result compares the reloaded checkbox with enable == "1".
                    if ((enable == "1") == res)
                        return true;
                }
                else
                {
                    // The remaining families take one GET to secruiedit.cgi. Alongside the TLS
                    // flag it also sends RemoteAccessPasswordUse=0, SetPassword=0 and empty
                    // passwords.
                    myData = "Action=SET_RUISECU&UseRemoteUiSsl=#ENABLE#&RemoteAccessPasswordUse=0&SetPassword=0&disp_UseRemoteUiSsl=on&Password=&Confirmpass=";
                    myData = myData.Replace("#ENABLE#", enable);
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/secruiedit.cgi?" + myData);
                    await FH.WaitForElementAsync(page, "#contents > div.ContentModule > div.ContentOperation > fieldset > input");
                    string html = await FH.GetInnerHTMLAsync(page, 2000, throwOnError: true);
                    // The reply page shows the state through a disp_onoff("N") call. The result is
                    // true when N matches enable.
                    if (html.Contains("disp_onoff(\"1\");") && (enable == "1"))
                        return true;
                    else if (html.Contains("disp_onoff(\"" + enable + "\");"))
                        return true;
                }
            }

            return false;
        }


        /// <summary>
        /// Returns the certificate name to use: certName itself if listed, otherwise the name with
        /// its date suffix one day earlier, then two days earlier, otherwise "". Because of this
        /// order, the newest matching name wins.
        /// </summary>
        public static async Task<string> CheckCertificateExistence(IPage page, string certName)
        {
            string certName1 = "";
            string certName2 = "";
            if (Globals.iRType == "iR-ADV")
            {
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?Flag=KeyList_Data&PageFlag=c_keyls.tpl&Dummy=" + Globals.GetDummy());
            }
            else if (Globals.iRType == "Lexmark")
            {
                await FH.ClickElementAsync(page, "#Settings-Security-link > a > span");
                await FH.WaitForElementAsync(page, "#CertManagement > div > div.panel-header > span");
                await FH.ClickElementAsync(page, "#CertManagement > div > div.panel-header > span");
                // This family searches table cells on the certificate-management panel instead of
                // raw HTML.
                if (await FH.FindTDAsync(page, certName))
                    return certName;
                certName1 = CalcCertName(certName, 1);
                if (await FH.FindTDAsync(page, certName1))
                    return certName1;
                certName2 = CalcCertName(certName, 2);
                if (await FH.FindTDAsync(page, certName2))
                    return certName2;
                return "";
            }
            else if (Globals.iRType == "LBP253")
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_key.html");
            else
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi");
            // The other families share one check on the list page's HTML. A name counts as present
            // either as element text >NAME< or as a script argument ,'NAME',.
            await FH.WaitForPageReadyAsync(page);
            string html = await FH.GetInnerHTMLAsync(page, 2000);
            if (html.Contains(">" + certName + "<") || html.Contains(",'" + certName + "',"))
                return certName;
            // Each fallback name is computed only after the previous name was not found.
            certName1 = CalcCertName(certName, 1);
            if (html.Contains(">" + certName1 + "<") || html.Contains(",'" + certName1 + "',"))
                return certName1;
            certName2 = CalcCertName(certName, 2);
            if (html.Contains(">" + certName2 + "<") || html.Contains(",'" + certName2 + "',"))
                return certName2;
            return "";
        }

        /// <summary>
        /// Builds the name of a certificate dated subtract days earlier, reading the part after the
        /// last underscore as a yyMMdd date. Only its first six characters are read, and anything
        /// after them is dropped from the result; the prefix up to and including the underscore is
        /// kept. DateTime handles month and year rollover, so a suffix for the first of a month
        /// minus one day gives the last day of the previous month.
        /// </summary>
        private static string CalcCertName(string certName, int subtract)
        {
            try
            {
                string sName = "";
                string date1 = "";
                int pos = certName.LastIndexOf('_');
                // Without an underscore, date1 stays empty, the Substring below throws, and the
                // catch returns "".
                if (pos >= 0)
                {
                    sName = certName.Substring(0, pos + 1);
                    date1 = certName.Substring(pos + 1);
                }
                // Two-digit years are read as 20yy, and the result is written back as two digits
                // through Year % 100.
                string date2 = "20" + date1.Substring(0, 2) + "-" + date1.Substring(2, 2) + "-" + date1.Substring(4, 2);
                DateTime dt = DateTime.Parse(date2);
                DateTime dt2 = dt.AddDays(-subtract);
                return sName + (dt2.Year % 100).ToString("00") + dt2.Month.ToString("00") + dt2.Day.ToString("00");
            }
            catch
            {
                // Any parse failure, such as a suffix shorter than six characters or one that is
                // not a valid date, yields "" instead of an exception.
                return "";
            }
        }
    }
}
