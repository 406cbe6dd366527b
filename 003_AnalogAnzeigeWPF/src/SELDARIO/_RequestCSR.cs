/*
 * Creates a certificate signing request on a device's web interface through a Playwright page and
 * saves the PEM under the certificate folder. RequestCSR reads signature algorithm, key algorithm
 * and timeout from SELDARIO.ini beside the executable, then branches on Globals.iRType. The
 * "iR-ADV" branch and the catch-all branch drive device CGI pages by URL: they remove an old key,
 * submit the request, and pass to WaitForCSRAndWriteAsync, which polls the first textarea for the
 * PEM block. The "Lexmark" branch fills a popup form, waits with WaitForLexCSRAsync until the
 * entry is listed, then downloads the CSR file.
 */
using System;
using System.Net.Http;
using Microsoft.Playwright;

namespace SELDARIO
{
    /// <summary>
    /// Holds only static members, so callers use it without an instance and no state is kept
    /// between calls.
    /// </summary>
    class _RequestCSR

    {

        /// <summary>
        /// The parameter holds subject fields separated by '#' in the order CN, C, S, L, O, OU, and
        /// needs at least six parts or indexing splitVar[5] throws. The method returns true once a
        /// CSR file is written or downloaded. Only the two wait helpers catch exceptions, so a
        /// failing navigation or form call here reaches the caller.
        /// </summary>
        public static async System.Threading.Tasks.Task<bool> RequestCSR(IPage page, string certFile, string parameter)

        {

            string exePath = System.AppContext.BaseDirectory;
            // The INI is resolved against the application base directory, not the current working
            // directory, so the lookup does not depend on where the program was started.
            IniFile myIniFile = new IniFile(System.IO.Path.Combine(exePath, "SELDARIO.ini"));
            string csrSigAlg = myIniFile.IniReadValue("CertificateRequests", "SigAlg");

            string csrKeyAlg = myIniFile.IniReadValue("CertificateRequests", "KeyAlg");

            string myKeyAlg = "";

            string mySigAlg = "";

            string myKeyType = "";

            string token = "";

            string data = "";

            // certName is the key name shown on the device and the text later searched for in its
            // lists, while certFile names the local output file.
            string certName = Globals.CreateCertName(certFile);

            int typeAdd = 0;

            int requestTimeOut;
            // TryParse leaves requestTimeOut at 0 when the value is missing or not a number, which
            // the next line turns into the 60 second default.
            int.TryParse(myIniFile.IniReadValue("CertificateRequests", "RequestTimeOut(s)"), out requestTimeOut);

            if (requestTimeOut == 0) requestTimeOut = 60;



            Globals.WriteResult("RequestCSR", "checking CSR existence ...");

            if (Globals.iRType == "iR-ADV")

            {

                // Splits the INI key algorithm into a size string and a device key type, e.g.
                // "ECDSAP384" gives "384" with type "3", and "RSA2048" gives "2048" with type "1".
                // A value shorter than three characters gives an empty size.
                if (csrKeyAlg.Length >= 6 && csrKeyAlg.Substring(0, 6) == "ECDSAP")

                {
                    myKeyAlg = csrKeyAlg.Substring(6);
                    myKeyType = "3";
                    typeAdd = 3;
                }
                else

                {
                    myKeyAlg = csrKeyAlg.Length >= 3 ? csrKeyAlg.Substring(3) : "";
                    myKeyType = "1";
                    typeAdd = 0;
                }

                // The signature code is a base of 5, 6 or 7 shifted by typeAdd for ECDSA keys,
                // e.g. SHA384 with an ECDSA key gives "9". Any other value leaves mySigAlg empty.
                switch (csrSigAlg)

                {

                    case "SHA256":

                        mySigAlg = (5 + typeAdd).ToString();

                        break;

                    case "SHA384":

                        mySigAlg = (6 + typeAdd).ToString();

                        break;

                    case "SHA512":

                        mySigAlg = (7 + typeAdd).ToString();

                        break;

                }

                // Loads the key list so that existing entries tied to the '128' marker can be
                // deleted before the new request.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?Flag=KeyList_Data&PageFlag=c_keyls.tpl");
                string html = await FH.GetInnerHTMLAsync(page, 2000);

                int pos2 = html.IndexOf("'128'", StringComparison.OrdinalIgnoreCase);
                string lastId = null;

                // The page is re-read after every pass, so the loop ends when the list no longer
                // contains the '128' marker, when no key link precedes it, or when the key just
                // deleted is listed again (its delete did not take). A marker at index 0 is not
                // matched, because the test is pos2 > 0.
                while (pos2 > 0)

                {

                    Globals.WriteResult("RequestCSR", "deleting old CSR ...");

                    // Finds the key link nearest before the marker. The id is taken as the second
                    // comma-separated field of the text between them, with quotes and backslashes
                    // removed.
                    int pos = html.LastIndexOf("CertificateClick", pos2, StringComparison.OrdinalIgnoreCase);

                    if (pos > 0)

                    {

                        string partString = html.Substring(pos - 1, pos2 - pos);
                        string[] idParts = partString.Split(',');
                        string id = idParts.Length > 1 ? idParts[1].Replace("'", "") : "";

                        id = id.Replace("\\", "");
                        // Stops when the same id comes back after a delete, so a key the device
                        // refuses to remove cannot loop forever.
                        if (id == lastId) break;
                        lastId = id;

                        token = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token");

                        // The same id is sent as both KeyCertId and DfltKeyId, and the form's
                        // current Token is inserted so the device accepts the request.
                        data = "Flag=KeyDel_Data&PageFlag=c_keylb.tpl&FuncTypeFlag=&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=KeyList_Data&CoreNXPage=c_keyls.tpl&CoreIncPartPg=c_keyls.tpl&disp=&Dummy=$DUMMY$" +
                            "&Token=$TOKEN$&KeyCertId=$ID$&DefaultId=128&CertFlag=0&KeyStatus=0&KeyUsage=0&StoreType=&DfltKeyId=$ID$&FuncPecId=" +
                            "&PreInstFlg=false&KeyNXAction=.%2Fcdkeycert.cgi&KeyNXFlag=KeyList_Data&KeyNXPage=c_keyls.tpl";

                        // The Dummy value changes with the tick count. The product is plain int
                        // arithmetic and can wrap to a negative number.
                        data = data.Replace("$DUMMY$", (Environment.TickCount * 100).ToString());

                        data = data.Replace("$TOKEN$", token);

                        data = data.Replace("$ID$", id);

                        await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data);

                        // Navigation errors are ignored while the page settles, because the delete
                        // may redirect before the list is read again.
                        await FH.StabilizePageAsync(page, timeoutMs: 10000, ignoreNavErrors: true);

                    }
                    else break;

                    html = await FH.GetInnerHTMLAsync(page, 2000);
                    pos2 = html.IndexOf("'128'", StringComparison.OrdinalIgnoreCase);

                }

                // Opens the key creation form and waits for SUBMIT_FORM, so the Token and the
                // field list read next come from this page.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?CountryName=NL&Flag=Init_Data&PageFlag=c_keymkc.tpl&CoreNXAction=&CoreNXFlag=&CoreNXPage=&KeyNXAction=&KeyNXFlag=&KeyNXPage=&disp=&Dummy=" + (Environment.TickCount * 100).ToString());
                await FH.WaitForFormAsync(page, "SUBMIT_FORM");
                html = await FH.GetInnerHTMLAsync(page, 2000);
                // Only forms that contain the CsrSubjAltSlctType field get subject alternative
                // name parameters added.
                bool supportAltName = html.Contains("CsrSubjAltSlctType");

                token = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token");

                Globals.WriteResult("RequestCSR", "requesting CSR ...");

                // The device's field names differ from the variables: CsrKeyAlg takes the
                // signature code and CsrKeyLength takes the key size string. "$C$" does not match
                // inside "$CN$", so the replacement order does not matter.
                data = "CsrKeyName=$CERTNAME$&CsrKeyType=$KEYTYPE$&CsrKeyAlg=$SIGALG$&CsrKeyLength=$KEYALG$&CsrCountryName=$C$&CsrOrgan=$O$&CsrPrfAndCtyGov=$S$&CsrOrgUnit=$OU$&CsrLocalAuth=$L$&CsrCommonName=$CN$&CsrIssueCert=1&CountryName=$C$&Flag=CsrKeyMake_Data&PageFlag=c_keycrslb.tpl&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=Init_Data&CoreNXPage=c_keymkc.tpl&KeyNXAction=.%2Fcdkeycert.cgi&KeyNXFlag=Init_Data&KeyNXPage=c_keylb.tpl&CoreIncPartPg=&disp=&Dummy=$DUMMY$&Token=$TOKEN$";
                data = data.Replace("$DUMMY$", (Environment.TickCount * 100).ToString());
                data = data.Replace("$TOKEN$", token);

                string[] splitVar = parameter.Split('#');

                data = data.Replace("$KEYTYPE$", myKeyType);
                data = data.Replace("$SIGALG$", mySigAlg);
                data = data.Replace("$KEYALG$", myKeyAlg);
                // Subject values are percent-escaped because they go straight into the query
                // string.
                data = data.Replace("$CERTNAME$", Uri.EscapeDataString(certName));
                data = data.Replace("$CN$", Uri.EscapeDataString(splitVar[0]));
                data = data.Replace("$C$", Uri.EscapeDataString(splitVar[1]));
                data = data.Replace("$S$", Uri.EscapeDataString(splitVar[2]));
                data = data.Replace("$L$", Uri.EscapeDataString(splitVar[3]));
                data = data.Replace("$O$", Uri.EscapeDataString(splitVar[4]));
                data = data.Replace("$OU$", Uri.EscapeDataString(splitVar[5]));

                if (supportAltName)
                {
                    // Type "2" is sent with the common name as the alternative name.
                    data += "&CsrSubjAltSlctType=$ALTTYPE$&CsrSubjAlt=$ALTNAME$";
                    data = data.Replace("$ALTTYPE$", "2");
                    data = data.Replace("$ALTNAME$", Uri.EscapeDataString(splitVar[0]));
                }

                 await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data);

                // The request is sent as a GET. The result then depends on the PEM appearing in
                // the page before requestTimeOut runs out.
                return await WaitForCSRAndWriteAsync(page, certFile, requestTimeOut);
            }
            else if (Globals.iRType == "Lexmark")

            {

                // The Lexmark flow works through the UI with CSS selectors. Fixed one second
                // delays give the panels and popups time to open before the next click.
                await FH.ClickElementAsync(page, "#Settings-Security-link > a > span");
                await FH.WaitForElementAsync(page, "#CertManagement > div > div.panel-header > span")
                    ;

                await FH.ClickElementAsync(page, "#CertManagement > div > div.panel-header > span");

                await System.Threading.Tasks.Task.Delay(1000);

                string[] splitVar = parameter.Split('#');
                string cn = splitVar[0];

                // An existing certificate with the same name is selected, deleted and confirmed in
                // the popup. The flow then waits for the generate button to return.
                if (await FH.FindTDAsync(page, certName))

                {

                    Globals.WriteResult("RequestCSR", "deleting old CSR ...");

                    await FH.ClickTDContainingTextAsync(page, certName);
                    await System.Threading.Tasks.Task.Delay(1000);

                    await FH.ClickElementAsync(page, "#DeleteCert");
                    await System.Threading.Tasks.Task.Delay(1000);

                    await FH.ClickElementAsync(page, "body > div.popup > div.popup-buttonrow > button.squared.popup-button.popup2.popup-2");

                    await FH.WaitForElementAsync(page, "button[data-popupcontent=GenerateNewCertificate]");
                }

                Globals.WriteResult("RequestCSR", "requesting CSR ...");

                await FH.ClickElementAsync(page, "button[data-popupcontent=GenerateNewCertificate]");
                await System.Threading.Tasks.Task.Delay(1000);

                await FH.SetElementValueAsync(page, "#setting_CERT_FRIENDLY_NAME", certName);
                await FH.SetElementValueAsync(page, "#setting_CERT_COMMON_NAME", cn);
                await FH.SetElementValueAsync(page, "#setting_CERT_ORG_NAME", splitVar[4]);
                await FH.SetElementValueAsync(page, "#setting_CERT_UNIT_NAME", splitVar[5]);
                await FH.SetElementValueAsync(page, "#setting_CERT_COUNTRY_REGION", splitVar[1]);
                await FH.SetElementValueAsync(page, "#setting_CERT_PROVINCE_NAME", splitVar[2]);
                await FH.SetElementValueAsync(page, "#setting_CERT_CITY_NAME", splitVar[3]);
                // The subject alternative name is the common name with a "DNS:" prefix.
                await FH.SetElementValueAsync(page, "#setting_CERT_SUBJECT_ALTERNATE_NAME", "DNS:" + cn);

                // Drops the first three characters of the INI value, e.g. "RSA2048" gives "2048",
                // which is written into the key size setting.
                myKeyAlg = csrKeyAlg.Length >= 3 ? csrKeyAlg.Substring(3) : "";

                await FH.SetElementValueAsync(page, "#setting_20078", myKeyAlg);

                await FH.ClickElementAsync(page, "body > div.popup-modal-container > div.popup-modal > div.popup-modal-content.setting-contents > div > button:nth-child(1) > span");

                // Waits for the new entry in the list. The result is not checked, so the steps
                // below run even after a timeout.
                await WaitForLexCSRAsync(page, certName, requestTimeOut);

                await System.Threading.Tasks.Task.Delay(1000);

                await FH.ClickTDContainingTextAsync(page, certName);
                await System.Threading.Tasks.Task.Delay(1000);

                string TargetPath = System.IO.Path.Combine(Globals.CertificateBasePath(), certFile);

                // Selects the new entry and downloads the CSR through the page's download button
                // into the certificate folder under certFile.
                bool bResult = await Downloader.DownloadToFileWithPlaywrightAsync(
                    page,
                    "#downloadCsr",
                    TargetPath);

                // A failed download falls through to the final return false.
                if (bResult) return true;
            }

            else

            {

                // This branch uses its own codes: signatures 1 to 3, and keys 0 to 6 for RSA512 up
                // to ECDSAP521. Values not listed leave the code empty.
                switch (csrSigAlg)

                {

                    case "SHA256":

                        mySigAlg = "1";

                        break;

                    case "SHA384":

                        mySigAlg = "2";

                        break;

                    case "SHA512":

                        mySigAlg = "3";

                        break;

                }

                switch (csrKeyAlg)

                {

                    case "RSA512":

                        myKeyAlg = "0";

                        break;

                    case "RSA1024":

                        myKeyAlg = "1";

                        break;

                    case "RSA2048":

                        myKeyAlg = "2";

                        break;

                    case "RSA4096":

                        myKeyAlg = "3";

                        break;

                    case "ECDSAP256":

                        myKeyAlg = "4";

                        break;

                    case "ECDSAP384":

                        myKeyAlg = "5";

                        break;

                    case "ECDSAP521":

                        myKeyAlg = "6";

                        break;

                }

                // For "LBP253", the first viewPropCsr link marks an old CSR. Its id is the text
                // between the following parentheses, sent as field i0008 through the fifth form on
                // the page.
                if (Globals.iRType == "LBP253")
                {
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_key.html");
                    string html = await FH.GetInnerHTMLAsync(page, 2000);
                    int pos = html.IndexOf("viewPropCsr", StringComparison.OrdinalIgnoreCase);
                    if (pos > 0)
                    {
                        Globals.WriteResult("RequestCSR", "deleting old CSR ...");
                        pos = html.IndexOf("(", pos);
                        if (pos > 0)
                        {
                            // The id runs from "(" to ")", so "viewPropCsr(12)" gives "12".
                            string id = Globals.GetStringBetween(html, "(", ")", pos + 1);
                            var formName = await FH.GetFormNameByIndexAsync(page, 4);
                            await FH.FillAndSubmitFormWithOptionsAndWaitAsync(page, formName,
                                new System.Collections.Generic.Dictionary<string, string> { { "i0008", id } },
                                null, null, false, 3000, true, false, null);
                            await FH.WaitForPageReadyAsync(page);
                        }
                    }
                    Globals.WriteResult("RequestCSR", "requesting CSR ...");
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_sec_generate_csr.html");
                    await FH.WaitForPageReadyAsync(page);
                    // Key codes 4 to 6 are the ECDSA sizes, which need the i2015B checkbox set
                    // before the form is filled.
                    if (myKeyAlg == "4" || myKeyAlg == "5" || myKeyAlg == "6") await FH.SetCheckboxValueAsync(page, "#i2015B", true);
                    string[] splitVar = parameter.Split('#');
                    // Maps S, L, O, OU and CN to the i20x2 fields. The country part, splitVar[1],
                    // is not sent in this form. The submit waits up to 15 seconds.
                    await FH.FillAndSubmitFormWithOptionsAndWaitAsync(page, "mSecGenerateCsr",
                        new System.Collections.Generic.Dictionary<string, string>
                        {
                            { "i2110", mySigAlg },
                            { "i2011", myKeyAlg },
                            { "i2002", certName },
                            { "i2052", splitVar[2] },
                            { "i2062", splitVar[3] },
                            { "i2072", splitVar[4] },
                            { "i2082", splitVar[5] },
                            { "i2092", splitVar[0] }
                        },
                        null, null, false, 15000, true, false, null);
                    await FH.WaitForPageReadyAsync(page);
                }
                else
                {
                    // The other device types list keys on keymanage.cgi. Only one key near the
                    // ",128," marker is deleted, with no repeat loop as in iR-ADV.
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi");

                    string html = await FH.GetInnerHTMLAsync(page, 2000);

                    int pos2 = html.IndexOf(",128,", StringComparison.OrdinalIgnoreCase);

                    if (pos2 > 0)

                    {

                        Globals.WriteResult("RequestCSR", "deleting old CSR ...");

                        // The id is read between "disp_KeyInfo(" and the next comma in the text
                        // that runs from the link to the marker.
                        int pos = html.LastIndexOf("disp_KeyInfo", pos2);

                        if (pos > 0)

                        {

                            string partString = html.Substring(pos, pos2 - pos);

                            string id = Globals.GetStringBetween(partString, "disp_KeyInfo(", ",", 1);

                            await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi?Action=GO_KEY_KEYDEL&KeyID=" + id);
                            // Waits until the reloaded list shows key links again before the new
                            // request is sent.
                            await FH.WaitForTextInInnerHtmlAsync(page, "disp_KeyInfo(");

                        }

                    }
                    await System.Threading.Tasks.Task.Delay(1000);

                    Globals.WriteResult("RequestCSR", "requesting CSR ...");

                    string[] splitVar = parameter.Split('#');

                    // KeyAlg and KeyLength_ECDSA are fixed at 0, and the key choice travels only
                    // in KeyLength as the code from the table above.
                    data = "Action=SET_NEWKEY&KeyID=0&CertPublish=1&KeyName=$CERTNAME$&SignatureAlgorithm=$SIGALG$&KeyAlg=0" +
                        "&KeyLength=$KEYALG$&KeyLength_ECDSA=0" +
                        "&CertCountry=$C$&CertState=$S$&CertLocation=$L$&CertOrg=$O$&CertOrgUnit=$OU$&CertShareName=$CN$";

                    data = data.Replace("$SIGALG$", mySigAlg);
                    data = data.Replace("$KEYALG$", myKeyAlg);
                    data = data.Replace("$CERTNAME$", Uri.EscapeDataString(certName));
                    data = data.Replace("$CN$", Uri.EscapeDataString(splitVar[0]));
                    data = data.Replace("$C$", Uri.EscapeDataString(splitVar[1]));
                    data = data.Replace("$S$", Uri.EscapeDataString(splitVar[2]));
                    data = data.Replace("$L$", Uri.EscapeDataString(splitVar[3]));
                    data = data.Replace("$O$", Uri.EscapeDataString(splitVar[4]));
                    data = data.Replace("$OU$", Uri.EscapeDataString(splitVar[5]));

                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanageCsrGen.cgi?" + data);
                    await FH.WaitForPageReadyAsync(page);
                }

                // Both non-Lexmark device paths finish by polling for the PEM text on the
                // resulting page.
                return await WaitForCSRAndWriteAsync(page, certFile, requestTimeOut);
            }



            // Reached only from the Lexmark branch when the download fails.
            return false;



        }

        // Polls the first textarea until a CSR PEM appears or the timeout elapses.
        private static async System.Threading.Tasks.Task<bool> WaitForCSRAndWriteAsync(
            IPage page,
            string certFile,
            int requestTimeOutSeconds)
        {
            // Any exception, including a failed file write, is reported as false and not rethrown.
            try
            {
                // Polls every 50 ms against the local clock, so a 60 second timeout allows roughly
                // 1200 reads.
                var endTime = DateTime.Now.AddSeconds(requestTimeOutSeconds);
                while (DateTime.Now <= endTime)
                {
                    string htm = await FH.GetFirstTextAreaValueAsync(page);
                    // The END marker test is case-sensitive, but the BEGIN search is not. The
                    // extract runs from BEGIN through the end of the END marker, and other text is
                    // dropped.
                    if (!string.IsNullOrEmpty(htm) && htm.Contains("-----END CERTIFICATE REQUEST-----"))
                    {
                        int pos = htm.IndexOf("-----BEGIN CERTIFICATE REQUEST-----", StringComparison.OrdinalIgnoreCase);
                        if (pos >= 0)
                        {
                            int endPos = htm.IndexOf("-----END CERTIFICATE REQUEST-----", pos, StringComparison.OrdinalIgnoreCase);
                            if (endPos > pos)
                            {
                                int pos2 = endPos + "-----END CERTIFICATE REQUEST-----".Length;
                                string csrPem = htm.Substring(pos, pos2 - pos);
                                string fullPath = System.IO.Path.Combine(Globals.CertificateBasePath(), certFile);
                                // WriteAllText replaces any existing file of the same name.
                                System.IO.File.WriteAllText(fullPath, csrPem);
                                return true;
                            }
                        }
                    }

                    await System.Threading.Tasks.Task.Delay(50);
                }

                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true as soon as a table cell with certName appears. It checks every 10 ms and
        /// returns false once the timeout has passed or a lookup throws.
        /// </summary>
        private static async System.Threading.Tasks.Task<bool> WaitForLexCSRAsync(IPage page, string certName, int requestTimeOutSeconds)
        {
            try
            {
                var endTime = DateTime.Now.AddSeconds(requestTimeOutSeconds);
                while (!await FH.FindTDAsync(page, certName))
                {
                    if (DateTime.Now > endTime) return false;
                    await System.Threading.Tasks.Task.Delay(10);
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Builds a header value such as "a=1; b=2" from the context's cookies for baseUrl. It
        /// returns an empty string when there are none or the lookup throws.
        /// </summary>
        private static async System.Threading.Tasks.Task<string> BuildCookieHeaderAsync(IPage page, string baseUrl)
        {
            try
            {
                var cookies = await page.Context.CookiesAsync(new[] { baseUrl });
                if (cookies == null || cookies.Count == 0) return string.Empty;
                return string.Join("; ", System.Linq.Enumerable.Select(cookies, c => c.Name + "=" + c.Value));
            }
            catch
            {
                return string.Empty;
            }
        }

    }

}
