/*
 * Uploads a signed certificate file to a device's web interface through a Playwright page,
 * choosing one of four upload flows by the value of Globals.iRType. Each flow finds the pending
 * CSR entry on the device page, reads the ID or token its form needs, builds a MultipartUploadSpec
 * and sends it through PlaywrightMultipartUploader. Success is judged afterwards: in most flows
 * the CSR marker must have left the reloaded page, and in the Lexmark flow the JSON reply must
 * carry an empty error. SetOrReplaceField lets the iR-ADV flow retry on the same spec with one
 * field changed, and ToShortFileName shortens the file name sent in every upload.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Microsoft.Playwright;

namespace SELDARIO
{
    internal class _InstallCertificateFromCSR
    {


        /// <summary>
        /// Returns false when the file is missing or when the iR-ADV or Lexmark lookups fail,
        /// because those cases fall through to the final return. In the legacy flows the result
        /// comes only from the closing page check, whether or not an upload was sent.
        /// </summary>
        public static async Task<bool> InstallCertificateFromCSR(IPage page, string certFile)
        {
            string token = "";

            // certFile is relative to the configured certificate base path, and the existence
            // check runs before any browser work.
            string fullCertPath = Path.Combine(Globals.CertificateBasePath(), certFile);
            if (!File.Exists(fullCertPath))
            {
                Logger.Log("Certificate file not found.");
                return false;
            }
            // certName is used only by the Lexmark flow, as the table cell text to look for and as
            // the friendlyName query value.
            string certName = Globals.CreateCertName(certFile);

            Globals.WriteResult("InstallCertificateFromCSR", "checking CSR existence ...");

            string html;

            // The branch is picked by an exact, case-sensitive string compare, so any other value
            // ends up in the legacy flows.
            if (Globals.iRType == "iR-ADV")
            {
                // The key list page shows the pending CSR as a link whose href contains '128'. The
                // same marker is searched for again after the upload to see whether it is gone.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?Flag=KeyList_Data&PageFlag=c_keyls.tpl");
                html = await FH.GetInnerHTMLAsync(page);
                // Clicking the entry opens SUBMIT_FORM, which is awaited for up to 15000 ms before
                // its hidden fields are read.
                bool isSuccess = await FH.ClickElementByHREFAsync(page, "'128'");
                if (isSuccess)
                {
                    await FH.WaitForFormAsync(page, "SUBMIT_FORM", 15000);

                    string keyCertId = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "KeyCertId");
                    token = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token");
                    Globals.WriteResult("InstallCertificateFromCSR", "installing certificate from CSR ...");

                    // Without both KeyCertId and Token no upload is tried, and the method returns
                    // false at its end.
                    if (!string.IsNullOrEmpty(keyCertId) && !string.IsNullOrEmpty(token))
                    {
                        // No CRLF is written before the first boundary, and two dashes are added
                        // to the boundary in the delimiters. The other flows set these two flags
                        // differently.
                        var specIrAdv = new MultipartUploadSpec
                        {
                            Url = new Uri(Globals.HTTPCall + "/cdkinstall.cgi"),
                            BoundaryValue = "---------------------------0123456789012",
                            LeadingCrlfBeforeFirstBoundary = false,
                            PrependTwoDashesToBoundaryDelimiter = true,
                            ExtraHeaders = "",
                            FilePart = new FilePartSpec
                            {
                                FormFieldName = "FileName",
                                FilePath = fullCertPath,
                                FileNameOverride = ToShortFileName(fullCertPath),
                                ContentType = "application/x-x509-ca-cert"
                            }
                        };

                        specIrAdv.Fields.Add(("StoreType", "6"));
                        specIrAdv.Fields.Add(("KeyCertId", keyCertId));
                        // Dummy holds the milliseconds since local midnight. For example,
                        // 01:00:00.250 gives 3600250.
                        specIrAdv.Fields.Add(("Dummy", ((long)DateTime.Now.TimeOfDay.TotalMilliseconds).ToString()));
                        specIrAdv.Fields.Add(("Token", token));
                        specIrAdv.Fields.Add(("disp", ""));


                         // The server reply is ignored here; success is judged by reloading the
                         // key list.
                         await PlaywrightMultipartUploader.UploadMultipartAsync(page, specIrAdv);
 
                        await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?Flag=KeyList_Data&PageFlag=c_keyls.tpl");
 
                        html = await FH.GetInnerHTMLAsync(page);
                        // A hit past index 0 means the CSR link is still listed, so the first
                        // attempt is treated as failed.
                        int pos = html.IndexOf("'128'", StringComparison.OrdinalIgnoreCase);
                        if (pos > 0)
                        {
                            Logger.Log("Certificate install failed. Using 2nd method ...");
                            
                            // second call attempt reuses same params, replacing StoreType with "5"
                            SetOrReplaceField(specIrAdv, "StoreType", "5");

                             // The retry sends the same Dummy, KeyCertId and Token values as the
                             // first call, with only StoreType changed.
                             await PlaywrightMultipartUploader.UploadMultipartAsync(page, specIrAdv);

                            Globals.WriteResult("InstallCertificateFromCSR", "installing certificate from CSR ...");

                             await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?Flag=KeyList_Data&PageFlag=c_keyls.tpl");
                            await FH.StabilizePageAsync(page);
                            html = await FH.GetInnerHTMLAsync(page);
                            pos = html.IndexOf("'128'", StringComparison.OrdinalIgnoreCase);
                            // True only when the '128' marker has disappeared after the second
                            // upload.
                            return pos <= 0;
                        }

                        return true;
                    }
                }
            }
            else if (Globals.iRType == "Lexmark")
            {
                // The Lexmark flow reaches certificate management by clicking through the UI
                // already loaded in the page, not by navigating to a URL.
                await FH.ClickElementAsync(page, "#Settings-Security-link > a > span");
                await FH.WaitForElementAsync(page, "#CertManagement > div > div.panel-header > span");

                await FH.ClickElementAsync(page, "#CertManagement > div > div.panel-header > span");

                // The upload runs only if a table cell matching certName is found; otherwise the
                // method returns false.
                if (await FH.FindTDAsync(page, certName))
                {
                    // certName is appended to the query string as it is, without encoding.
                    string destUrl = "/webglue/uploadfile/UploadSignedCert?friendlyName=" + certName;

                    // The sessionKey cookie value is sent below as the X-Csrf-Token header.
                    token = await FH.GetCookieValueAsync(page, Globals.HTTPCall, "sessionKey");
                    Globals.WriteResult("InstallCertificateFromCSR", "installing certificate from CSR ...");

                    // Playwright Multipart
                    var specLexmark = new MultipartUploadSpec
                    {
                        Url = new Uri(Globals.HTTPCall + destUrl),
                        BoundaryValue = "---------------------------0123456789012",
                        LeadingCrlfBeforeFirstBoundary = true,
                        PrependTwoDashesToBoundaryDelimiter = false,
                        ExtraHeaders = $"Referer: {Globals.HTTPCall}/\r\nX-Requested-With: XMLHttpRequest\r\nX-Csrf-Token: {token}\r\n",
                        FilePart = new FilePartSpec
                        {
                            FormFieldName = "UPLOAD_SIGNED_CERT",
                            FilePath = fullCertPath,
                            FileNameOverride = ToShortFileName(fullCertPath),
                            ContentType = "application/x-x509-ca-cert"
                        }
                    };

                    string resp = await PlaywrightMultipartUploader.UploadMultipartAsync(page, specLexmark);

                    // An empty "error" field in the JSON reply counts as success. When it is
                    // absent, the page HTML is checked for the same text before giving up.
                    if (!string.IsNullOrEmpty(resp) && resp.Contains("\"error\":\"\""))
                        return true;

                    html = await FH.GetInnerHTMLAsync(page, 2000, true);
                    if (!string.IsNullOrEmpty(html) && html.Contains("\"error\":\"\""))
                        return true;

                    return false;
                }
            }
            else
            {
                // Legacy Fallback: LBP253 / Others
                if (Globals.iRType == "LBP253")
                {
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_key.html");
                    await FH.StabilizePageAsync(page);

                    html = await FH.GetInnerHTMLAsync(page);
                    // The CSR entry may appear either as a javascript: link or as an onclick
                    // handler, so both forms are searched.
                    int pos = html.IndexOf("javascript:viewPropCsr", StringComparison.OrdinalIgnoreCase);
                    if (pos < 0)
                    {
                        pos = html.IndexOf("onclick=viewPropCsr", StringComparison.OrdinalIgnoreCase);
                    }

                    if (pos >= 0)
                    {
                        pos = html.IndexOf("(", pos, StringComparison.OrdinalIgnoreCase);
                        string id = html.Substring(pos + 1, 1);
                        // The token comes from the iToken field of the mSecurityKeyCsrDelete form
                        // and is the only extra field in the upload.
                        token = await FH.GetFormFieldValueAsync(page, "mSecurityKeyCsrDelete", "iToken");

                        Globals.WriteResult("InstallCertificateFromCSR", "installing certificate from CSR ...");

                        var specLbp253 = new MultipartUploadSpec
                        {
                            Url = new Uri(Globals.HTTPCall + "/cgi/m_sec_list_csr_regist.cgi"),
                            BoundaryValue = "---------------------------0123456789012",
                            LeadingCrlfBeforeFirstBoundary = true,
                            PrependTwoDashesToBoundaryDelimiter = true,
                            ExtraHeaders = "",
                            FilePart = new FilePartSpec
                            {
                                FormFieldName = "upldCsrReg",
                                FilePath = fullCertPath,
                                FileNameOverride = ToShortFileName(fullCertPath),
                                ContentType = "application/x-x509-ca-cert"
                            }
                        };

                        specLbp253.Fields.Add(("iToken", token));
                       await PlaywrightMultipartUploader.UploadMultipartAsync(page, specLbp253);
                    }
                }
                else
                {
                    await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi");
                    html = await FH.GetInnerHTMLAsync(page);
                    // Only a key row whose listing contains ",128," is handled, and a match at
                    // index 0 is not accepted.
                    int pos = html.IndexOf(",128,", StringComparison.OrdinalIgnoreCase);
                    if (pos > 0)
                    {
                        //disp_KeyInfo's number varies depending on ,4096,128,, hence narrowed-down ROI
                        int pos0 = html.LastIndexOf("disp_KeyInfo", pos, StringComparison.OrdinalIgnoreCase);
                        // LastIndexOf searches backward from the ",128," hit, so it finds the
                        // disp_KeyInfo call nearest before it, which belongs to that row.
                        if (pos0 > 0)
                        {
                            // The slice runs from that call up to the marker, so GetStringBetween
                            // reads only this row's arguments.
                            string partString = html.Substring(pos0, pos - pos0);
                            // The key ID is the text between "disp_KeyInfo(" and the next comma
                            // and is sent as KeyID.
                            string id = Globals.GetStringBetween(partString, "disp_KeyInfo(", ",", 1);

                            Globals.WriteResult("InstallCertificateFromCSR", "installing certificate from CSR ...");

                            var specOtherLbp = new MultipartUploadSpec
                            {
                                Url = new Uri(Globals.HTTPCall + "/keymanageCsrInst.cgi"),
                                BoundaryValue = "---------------------------0123456789012",
                                LeadingCrlfBeforeFirstBoundary = true,
                                PrependTwoDashesToBoundaryDelimiter = false,
                                ExtraHeaders = "",
                                FilePart = new FilePartSpec
                                {
                                    FormFieldName = "CsrFile",
                                    FilePath = fullCertPath,
                                    FileNameOverride = ToShortFileName(fullCertPath),
                                    ContentType = "application/x-x509-ca-cert"
                                }
                            };

                            // The short file name is sent twice: as a form field here and as the
                            // file part's file name.
                            specOtherLbp.Fields.Add(("StoreType", ""));
                            specOtherLbp.Fields.Add(("FileName", ToShortFileName(fullCertPath)));
                            specOtherLbp.Fields.Add(("Action", "SET_DETAIL_REGIST_INST"));
                            specOtherLbp.Fields.Add(("KeyID", id));


                            await PlaywrightMultipartUploader.UploadMultipartAsync(page, specOtherLbp);
                        }
                    }
                }

                // Both legacy flows share this check, which runs even when no upload was sent.
                await FH.StabilizePageAsync(page);

                html = await FH.GetInnerHTMLAsync(page, 2000, true);
                // If Globals.JSAlert is set, the attempt is treated as failed before the page
                // content is looked at.
                if (Globals.JSAlert)
                {
                    return false;
                }

                // Failure if either CSR marker form is still present; an empty page or one without
                // a marker counts as success.
                if (!string.IsNullOrEmpty(html) &&
                    (html.Contains("javascript:viewPropCsr") || html.Contains("onclick=viewPropCsr")))
                    return false;

                return true;
            }

            return false;
        }

        /// <summary>
        /// Matches names case-insensitively and replaces only the first match, storing the name
        /// with the casing given here. If no field matches, it appends a new one, so calling it
        /// twice with one name never adds a duplicate.
        /// </summary>
        public static void SetOrReplaceField(MultipartUploadSpec spec, string name, string value)
        {
            for (int k = 0; k < spec.Fields.Count; k++)
            {
                if (string.Equals(spec.Fields[k].Item1, name, StringComparison.OrdinalIgnoreCase))
                {
                    spec.Fields[k] = (name, value);
                    return;
                }
            }
            spec.Fields.Add((name, value));
        }
        /// <summary>
        /// Keeps the part before the first dot and the final extension. For example, "a.b.c"
        /// becomes "a.c", "cert.pem" stays unchanged, and ".hidden" is returned as it is.
        /// </summary>
        public static string ToShortFileName(string filePathOrName)
        {
            // 1. Get just the file name (e.g. "SIGEN12345678.cer.LESS.cer")
            string fileName = Path.GetFileName(filePathOrName);

            // 2. Find the position of the first dot
            int firstDot = fileName.IndexOf('.');
            if (firstDot <= 0)
            {
                // No dot or the file starts with '.', just return the name
                return fileName;
            }

            // 3. Separate everything before the first dot 
            string baseName = fileName.Substring(0, firstDot);
            // (e.g. "SIGEN12345678" for "SIGEN12345678.cer.LESS.cer")

            // 4. Grab the last dot's position to find the final extension
            int lastDot = fileName.LastIndexOf('.');
            // With a single dot lastDot equals firstDot, so names such as "cert.pem" skip this
            // step and come back whole.
            if (lastDot > firstDot)
            {
                string finalExt = fileName.Substring(lastDot); 
                // (e.g. ".cer" for "SIGEN12345678.cer.LESS.cer")

                // 5. Combine them: "SIGEN12345678" + ".cer"
                return baseName + finalExt;
            }

            // If no second dot was found, return what we have
            return fileName;
        }


    }
}
