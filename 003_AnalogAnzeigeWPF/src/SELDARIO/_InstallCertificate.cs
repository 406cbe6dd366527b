/*
 * Installs certificates on printer web interfaces by driving a Playwright page, choosing per-model
 * steps by the value of Globals.iRType ("Lexmark", "iR-ADV", "LBP253", or any other value, which
 * is handled as LBP). The two entry points, InstallCACertificate and InstallPKCS12Certificate,
 * follow a fixed sequence. They clear leftover files from the device's temporary store, upload the
 * file as a multipart POST built by PlaywrightMultipartUploader, register the uploaded file, and
 * then clean up or verify. Each step returns a bool, and the sequence stops at the first false.
 * Most steps confirm success by searching the page HTML for the file or certificate name, so each
 * step depends on the page the previous navigation left loaded.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Text.Json;
using System.Text.Json.Serialization;
using Microsoft.Playwright;
using static SELDARIO.Globals;
using static SELDARIO.FH;
using static SELDARIO.Logger;
using static SELDARIO._ActivateCertificate_PW;
using System.IO;
using System.Net.Http.Headers;
using System.Runtime.CompilerServices;
using static SELDARIO.GlobalApi;

namespace SELDARIO
{
    /// <summary>
    /// Holds only static helpers with no fields of their own; device state lives in the browser
    /// page and in Globals (HTTPCall base URL, iRType, certificate base path).
    /// </summary>
    internal class _InstallCertificate
    {
        /// <summary>
        /// Returns true only when the CA file exists under Globals.CertificateBasePath() and the
        /// model-specific upload and registration succeed. Lexmark takes a single direct upload.
        /// Other models run clean, upload, register, clean, and any false step ends the method with
        /// false.
        /// </summary>
        public static async Task<bool> InstallCACertificate(IPage page, string certFile)
        {
            string token = "";
            string fullCertPath = Path.Combine(Globals.CertificateBasePath(), certFile);
            // A missing file is logged and fails before any page interaction takes place.
            if (!File.Exists(fullCertPath))
            {
                Log("Certificate file not found."); 
                return false;
            }
            bool bResult = false;
            if (Globals.iRType == "Lexmark")
            {
                Globals.WriteResult("InstallCACertificate", "uploading CA certificate ...");
                // Opens Security and then Certificate Management before the upload; the one-second
                // delay gives the panel time to settle before the session cookie is read.
                await ClickElementAsync(page, "#Settings-Security-link > a > span", 5000);
                await WaitForElementAsync(page, "#CertManagement > div > div.panel-header > span", 5000);
                await ClickElementAsync(page, "#CertManagement > div > div.panel-header > span", 5000);
                await Task.Delay(1000);
                // The sessionKey cookie value is sent as the X-Csrf-Token header of the upload
                // below.
                token = await GetCookieValueAsync(page, Globals.HTTPCall, "sessionKey");
                var destUrl = "/webglue/uploadfile/UploadCASetting"; 
                // This spec sets a leading CRLF before the first boundary and no extra two dashes
                // on the delimiters; the other upload specs in this class set both flags the other
                // way. Header lines in ExtraHeaders are joined with CRLF.
                var specLexmarkCA = new MultipartUploadSpec
                {
                    Url = new Uri(Globals.HTTPCall + destUrl),
                    BoundaryValue = "---------------------------0123456789012",
                    LeadingCrlfBeforeFirstBoundary = true,
                    PrependTwoDashesToBoundaryDelimiter = false,
                    ExtraHeaders = "Referer: " + Globals.HTTPCall + "/\r\nX-Requested-With: XMLHttpRequest" + "\r\n" +"X-Csrf-Token:" + token + "\r\n",
                    FilePart = new FilePartSpec { 
                        FormFieldName = "UPLOAD_CA_SETTING", 
                        FilePath = fullCertPath, 
                        FileNameOverride = ToShortFileName(certFile), 
                        ContentType = "application/x-x509-ca-cert"
                    }
                }; 
                string resp = await PlaywrightMultipartUploader.UploadMultipartAsync(page, specLexmarkCA);
                // Success means an empty "error" field in the reply or a reply saying the
                // certificate is already installed. Any other reply leaves bResult false, so the
                // Lexmark path skips the next two blocks and returns false.
                if ((!string.IsNullOrEmpty(resp) && resp.Contains("\"error\":\"\"")) || resp.Contains("already installed")) return true;
            }
            else
            {
                // Non-Lexmark models first empty the temporary CA store, so leftover files are
                // gone before the new one is uploaded and registered.
                Globals.WriteResult("InstallCACertificate", "checking temp CA store ...");
                if (Globals.iRType == "iR-ADV")
                    bResult = await CleanCACertADV(page);
                else if (Globals.iRType == "LBP253")
                    bResult = await CleanCACertLBP253(page);
                else
                    bResult = await CleanCACertLBP(page);
            }
            if (bResult)
            {
                Globals.WriteResult("InstallCACertificate", "uploading CA certificate ...");
                // Store type "1" is what this method passes for CA files on iR-ADV.
                if (Globals.iRType == "iR-ADV")
                    bResult = await UploadCertificateADV(page, fullCertPath, "application/x-x509-ca-cert", "1");
                else 
                    if (Globals.iRType == "LBP253") 
                    bResult = await UploadCACertificateLBP253(page, fullCertPath);
                else
                    bResult = await UploadCACertificateLBP(page, fullCertPath);
            }
            if (bResult)
            {
                Globals.WriteResult("InstallCACertificate", "registering CA certificate ...");
                if (Globals.iRType == "iR-ADV")
                    bResult = await RegisterCACertADV(page, certFile);
                else if (Globals.iRType == "LBP253")
                    bResult = await RegisterCACertLBP253(page, certFile);
                else
                    bResult = await RegisterCACertLBP(page, certFile);
                // A second clean removes the uploaded file from the temp store after registration,
                // and its result becomes the method's result.
                if (bResult)
                {
                    if (Globals.iRType == "iR-ADV")
                        bResult = await CleanCACertADV(page);
                    else if (Globals.iRType == "LBP253")
                        bResult = await CleanCACertLBP253(page);
                    else
                        bResult = await CleanCACertLBP(page);
                }
                return bResult;
            }
            // Reached when cleaning or uploading failed, or on the Lexmark path when its reply did
            // not match.
            return false;
        }

        /// <summary>
        /// Installs a PKCS12 file under the name produced by Globals.CreateCertName. Lexmark always
        /// returns false here, and the method returns true at once if CheckCertificateExistence
        /// already reports that name. Otherwise it cleans the temp store, uploads, registers with
        /// the password and re-checks existence, so true means the name is visible on the device
        /// afterwards.
        /// </summary>
        public static async Task<bool> InstallPKCS12Certificate(IPage page, string certFile, string certPass)
        {
            string fullCertPath = Path.Combine(Globals.CertificateBasePath(), certFile);
            string certName = Globals.CreateCertName(certFile);

            if (!File.Exists(fullCertPath)) 
            { 
                Log("Certificate file not found."); 
                return false; 
            }
            bool bResult = false;
            if (Globals.iRType == "Lexmark")
            {
                return false;
            }
            Globals.WriteResult("InstallPKCS12Certificate", "checking certificate existence ...");
            // Requires exact string equality with certName, so a differently cased or partial name
            // counts as absent.
            if (await CheckCertificateExistence(page, certName) == certName)
            {
                return true; 
            }
            Globals.WriteResult("InstallPKCS12Certificate", "checking temp cert store ...");
            if (Globals.iRType == "iR-ADV")
                bResult = await CleanCertADV(page);
            else 
                if (Globals.iRType == "LBP253") 
                bResult = await CleanCertLBP253(page);
            else
                bResult = await CleanCertLBP(page);
            if (!bResult) 
                return false;
            Globals.WriteResult("InstallPKCS12Certificate", "uploading PKCS12 certificate ...");
            // Store type "2" with content type application/x-pkcs12 is what this method passes for
            // key files on iR-ADV.
            if (Globals.iRType == "iR-ADV")
                bResult = await UploadCertificateADV(page, fullCertPath, "application/x-pkcs12", "2");
            else
                if (Globals.iRType == "LBP253")
                bResult = await UploadCertificateLBP253(page, fullCertPath);
            else
                bResult = await UploadCertificateLBP(page, fullCertPath);
            if (!bResult) return false;
            Globals.WriteResult("InstallPKCS12Certificate", "registering PKCS12 certificate ...");
            if (Globals.iRType == "iR-ADV")
                bResult = await RegisterPKCS12CertADV(page, certFile, certName, certPass);
            else if (Globals.iRType == "LBP253")
                bResult = await RegisterCertLBP253(page, certFile, certName, certPass);
            else
                bResult = await RegisterCertLBP(page, certFile, certName, certPass);
            // A successful registration is not enough on its own; the name must also be found by a
            // fresh existence check.
            if (bResult)
            {
                Log("verifying install ...");
                if (await CheckCertificateExistence(page, certName) == certName) 
                    return true; 
            }
            return false;
        }

        /// <summary>
        /// Updates a name/value pair in spec.Fields, matching names case-insensitively. The first
        /// match is replaced in place, keeping its position but taking the casing of the new name;
        /// with no match, the pair is appended at the end.
        /// </summary>
        public static void SetOrReplaceField(MultipartUploadSpec spec, string name, string value)
        {
            for (int i = 0; i < spec.Fields.Count; i++)
                if (string.Equals(spec.Fields[i].Item1, name, StringComparison.OrdinalIgnoreCase))
                { spec.Fields[i] = (name, value); return; }
            spec.Fields.Add((name, value));
        } 

        /// <summary>
        /// Drops any directory and keeps the part before the first dot plus the extension from the
        /// last dot. For example, "certs/ab12.device.cer" gives "ab12.cer". Names with no dot, a
        /// leading dot (firstDot 0) or a single dot come back as the bare file name unchanged.
        /// </summary>
        public static string ToShortFileName(string filePathOrName)
        {
            string name = Path.GetFileName(filePathOrName);
            int firstDot = name.IndexOf('.');
            if (firstDot > 0)
            {
                string baseId = name.Substring(0, firstDot);       // 3af72f122e88
                int lastDot = name.LastIndexOf('.');
                if (lastDot > firstDot)
                {
                    string ext = name.Substring(lastDot);          // .0 or .cer
                    name = baseId + ext;
                }
            }
            return name;
        }

        /// <summary>
        /// Deletes each file listed in the iR-ADV temporary CA file list and then returns true.
        /// Each entry appears in the HTML as draw_radio("name"). After each delete the page is
        /// re-read and searched again from the start, so the loop ends only when no such entry
        /// remains.
        /// </summary>
        public static async Task<bool> CleanCACertADV(IPage page)
        {
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + "Flag=CAFList_Data&PageFlag=c_crtfls.tpl&Dummy=" + Globals.GetDummy());
            await WaitForPageReadyAsync(page);

            string htm = await GetInnerHTMLAsync(page);
            int pos = htm.IndexOf("draw_radio(\"", StringComparison.OrdinalIgnoreCase);
            int pos2 = -1;
            if (pos > -1)
                Log("cleaning certificates from temp store...");
            while (pos > -1)
            {
                // 12 is the length of draw_radio(" so pos lands on the first character of the file
                // name, and pos2 finds the closing quote.
                pos = pos + 12;
                pos2 = htm.IndexOf("\"", pos);
                if (pos2 > pos)
                {
                    string certFile = htm.Substring(pos, pos2 - pos); 
                    if (!string.IsNullOrEmpty(certFile))
                    {
                        // The Token is read again on each pass because each delete reloads the
                        // page; without a token, the parameter is left out entirely.
                        string token = await GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token");
                        string tokenString = string.IsNullOrEmpty(token) ? "" : "&Token=" + token;
                        // The #CertFile# and #TOKENSTRING# placeholders are filled in next; the
                        // file name is URL-escaped and the token string is inserted as built.
                        string data = "FileName=#CertFile#" + "&StoreType=&Flag=CAFDel_Data&PageFlag=c_crtflb.tpl&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=CAFList_Data&CoreNXPage=c_crtfls.tpl&CoreIncPartPg=c_crtfls.tpl&disp=&KeyNXAction=.%2Fcdkeycert.cgi&KeyNXFlag=CAFList_Data&KeyNXPage=c_crtfls.tpl&disp=" + "#TOKENSTRING#" + "&Dummy=" + Globals.GetDummy();
                        data = data.Replace("#CertFile#", Uri.EscapeDataString(certFile)); 
                        data = data.Replace("#TOKENSTRING#", tokenString);
                        await NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data);
                        await WaitForPageReadyAsync(page);
                    }
                }
                htm = await GetInnerHTMLAsync(page);
                pos = htm.IndexOf("draw_radio(\"", StringComparison.OrdinalIgnoreCase);
            }
            // Returns true whether zero or many files were deleted.
            return true; 
        }

        /// <summary>
        /// Runs the same deletion loop as CleanCACertADV, but on the iR-ADV key file store
        /// (StoreType 2, KeyFDel_Data). The page is reached by running the page's own
        /// GoRegistryPage() script rather than by URL.
        /// </summary>
        public static async Task<bool> CleanCertADV(IPage page)
        {

            await ExecuteLocalJSAsync(page, "GoRegistryPage()");
            await WaitForPageReadyAsync(page);

            string htm = await GetInnerHTMLAsync(page);
            string htmLow = htm.ToLower();
            // The first search runs on a lower-cased copy while the name is cut from the original
            // HTML; later searches use a case-insensitive comparison on the original instead.
            int pos = htmLow.IndexOf("draw_radio(\"");
            int pos2 = -1;           
            if (pos > -1)
                Log("cleaning certificates from temp store...");
            while (pos > -1)
            {
                pos = pos + 12;
                pos2 = htm.IndexOf("\"", pos);
                if (pos2 > pos)
                {
                    string certFile = htm.Substring(pos, pos2 - pos);
                    if (!string.IsNullOrEmpty(certFile))
                    {
                        string token = await GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token");
                        string tokenString = string.IsNullOrEmpty(token) ? "" : "&Token=" + token;
                        string data = "FileName=#CertFile#" + "&StoreType=2&Flag=KeyFDel_Data&PageFlag=c_keyflb.tpl&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=KeyFList_Data&CoreNXPage=c_keyflb.tpl&CoreIncPartPg=c_keyfls.tpl&disp=&KeyNXAction=.%2Fcdkeycert.cgi&KeyNXFlag=KeyFList_Data&KeyNXPage=c_keyflb.tpl&disp=" + "#TOKENSTRING#" + "&Dummy=" + Globals.GetDummy();
                        data = data.Replace("#CertFile#", Uri.EscapeDataString(certFile));
                        data = data.Replace("#TOKENSTRING#", tokenString);
                        await NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data);
                        await WaitForPageReadyAsync(page);
                    }
                }
                htm = await GetInnerHTMLAsync(page, 2000, true);
                pos = htm.IndexOf("draw_radio(\"", StringComparison.OrdinalIgnoreCase);
            }
            return true; 
        }

        /// <summary>
        /// The LBP253 CA register page contains filedelete(1) when a file is waiting in the temp
        /// store. In that case the caFileDelete form is submitted with i0002 set to "1", and the
        /// submit result decides the return value. With nothing to delete, the method returns true.
        /// </summary>
        public static async Task<bool> CleanCACertLBP253(IPage page)
        {
            bool bResult;
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_ca_regist.html");
            await WaitForPageReadyAsync(page);
            string htm = await GetInnerHTMLAsync(page, 2000, true);
            if (htm.IndexOf("filedelete(1)") > -1)
            {
                Log("cleaning certificates from temp store...");
                await SetFormFieldValueAsync(page, "caFileDelete", "i0002", "1");
                bResult = await SubmitFormAndWaitAsync(page, "caFileDelete");
                if (bResult)
                {
                    await WaitForPageReadyAsync(page);
                    return true;
                }
                else
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Works like CleanCACertLBP253 but on the key store, using m_security_key_regist.html and
        /// the keyFileDelete form.
        /// </summary>
        public static async Task<bool> CleanCertLBP253(IPage page)
        {
            bool bResult;
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_key_regist.html");
            await WaitForPageReadyAsync(page);
            string htm = await GetInnerHTMLAsync(page, 2000, true);
            if (htm.IndexOf("filedelete(1)") > -1)
            { 
                Log("cleaning certificates from temp store...");
                await SetFormFieldValueAsync(page, "keyFileDelete", "i0002", "1");
                bResult = await SubmitFormAndWaitAsync(page, "keyFileDelete");
                if (bResult)
                {
                    await WaitForPageReadyAsync(page);
                    return true;
                }
                else
                    return false;
            }
            return true; 
        }

        /// <summary>
        /// Runs the page's fileRegist(1, name) script on the CA register page and reports success
        /// once the URL reaches m_security_ca.html.
        /// </summary>
        public static async Task<bool> RegisterCACertLBP253(IPage page, string certFile)
        {
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_ca_regist.html");
            await WaitForPageReadyAsync(page);
            await ExecuteLocalJSAsync(page, "fileRegist(1, '" + certFile + "')");
            await WaitForPageReadyAsync(page);
            return await WaitForUrlAsync(page, "m_security_ca.html");
        }

        /// <summary>
        /// Registers the uploaded PKCS12 file on LBP with a GET to keymanage.cgi carrying the file
        /// name, key name and password, then deletes the temp file. The HTML is captured between
        /// the two requests, so the result shows whether the post-registration page mentioned
        /// certName, not whether the delete worked.
        /// </summary>
        public static async Task<bool> RegisterCertLBP(IPage page, string certFile, string certName, string certPass)
        {
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi?Action=SET_KEYPASSWD" + "&FileName=" + Uri.EscapeDataString(certFile) + "&KeyName=" + Uri.EscapeDataString(certName) + "&KeyPasswd=" + Uri.EscapeDataString(certPass)); 
            // The page is read only after WaitUntilUrlNotContainsAsync reports that the URL no
            // longer contains "ACTION".
            await WaitUntilUrlNotContainsAsync(page, "ACTION");
            await WaitForPageReadyAsync(page);
            string htm = await GetInnerHTMLAsync(page);
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi?Action=GO_KEY_INSTKEYDEL" + "&FileName=" + Uri.EscapeDataString(certFile));
            await WaitUntilUrlNotContainsAsync(page, "DEL");
            await WaitForPageReadyAsync(page);
            return htm.Contains(certName);
        }

        /// <summary>
        /// Runs fileRegist(1, name) on the LBP253 key register page, which leads to the
        /// mSecKeyRegSet form (waited for up to 15000 ms). Field i2002 takes the key name and i2012
        /// the password, and the form is submitted. The result page is kept and the temp file is
        /// deleted afterwards, but the return value tests only that saved HTML for certName.
        /// </summary>
        public static async Task<bool> RegisterCertLBP253(IPage page, string certFile, string certName, string certPass)
        {
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_key_regist.html");
            await WaitForPageReadyAsync(page);
            await ExecuteLocalJSAsync(page, "fileRegist(1, '" + certFile + "')");
            await WaitForFormAsync(page, "mSecKeyRegSet", 15000);
            await SetFormFieldValueAsync(page, "mSecKeyRegSet", "i2002", certName);
            await SetFormFieldValueAsync(page, "mSecKeyRegSet", "i2012", certPass);
            await SubmitFormAndWaitAsync(page, "mSecKeyRegSet");
            await WaitForPageReadyAsync(page);
            string htm = await GetInnerHTMLAsync(page);
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_key_regist.html");
            await WaitForPageReadyAsync(page);
            await SetFormFieldValueAsync(page, "keyFileDelete", "i0002", "1");
            await SubmitFormAndWaitAsync(page, "keyFileDelete");
            await WaitForPageReadyAsync(page);
            return htm.Contains(certName);
        }

        /// <summary>
        /// Deletes each CA file in the LBP temp list and then returns true. Entries appear as
        /// disp_InstCAInfo('name'). The offset 16 skips the 15-character marker and its opening
        /// parenthesis; the text up to the next ")" is taken and single quotes are removed, so
        /// disp_InstCAInfo('ab.cer') yields ab.cer.
        /// </summary>
        public static async Task<bool> CleanCACertLBP(IPage page)
        {
            int pos = -1;
            int pos2 = -1;

            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/camanage.cgi?Action=GET_KEYREG");
            await WaitForPageReadyAsync(page);
            string htm = await GetInnerHTMLAsync(page);
            pos = htm.IndexOf("disp_InstCAInfo");
            // The loop test is pos > 0, so a marker found at index 0 is not treated as a hit.
            while (pos > 0)
            {
                pos = pos + 16;
                pos2 = htm.IndexOf(")", pos);
                if (pos2 > pos)
                {
                    Log("cleaning certificates from temp store...");
                    string certName = htm.Substring(pos, pos2 - pos).Replace("'","");
                    await NavigateAndWaitAsync(page, Globals.HTTPCall + "/camanage.cgi?Action=GO_CA_INSTKEYDEL&FileName=" + certName);
                    await WaitForPageReadyAsync(page);
                    // Waits for the URL to drop the file name, which marks the redirect after the
                    // delete.
                    await WaitUntilUrlNotContainsAsync(page, certName);
                    htm = await GetInnerHTMLAsync(page);
                }
                else
                    htm = "";
                pos = htm.IndexOf("disp_InstCAInfo");
            }
            return true;
        }

        /// <summary>
        /// Works like CleanCACertLBP but on the key store. The marker disp_instkeyinfo is 16
        /// characters, so the offset 17 also skips the parenthesis. The first search uses a
        /// lower-cased copy, and later ones ignore case on the original.
        /// </summary>
        public static async Task<bool> CleanCertLBP(IPage page)
        {
            int pos = -1;
            int pos2 = -1;

            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi?Action=GET_KEYREG");
            await WaitForPageReadyAsync(page);
            string htm = await GetInnerHTMLAsync(page);
            string htmLow = htm.ToLower();
            pos = htmLow.IndexOf("disp_instkeyinfo");
            while (pos > 0)
            {
                pos = pos + 17;
                pos2 = htm.IndexOf(")", pos);
                if (pos2 > pos)
                {
                    Log("cleaning certificates from temp store...");
                    string certName = htm.Substring(pos, pos2 - pos).Replace("'",""); 
                    await NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi?Action=GO_KEY_INSTKEYDEL&FileName=" + certName);
                    await WaitForPageReadyAsync(page);
                    await WaitUntilUrlNotContainsAsync(page, certName);
                    htm = await GetInnerHTMLAsync(page, 2000, true);
                }
                else
                    htm = "";
                pos = htm.IndexOf("disp_instkeyinfo", StringComparison.OrdinalIgnoreCase);
            }
            return true;
        }

        /// <summary>
        /// Registers an uploaded CA file on LBP with a GET to camanage.cgi and returns the result
        /// of the wait for the URL to stop containing "ACTION".
        /// </summary>
        public static async Task<bool> RegisterCACertLBP(IPage page, string certFile)
        {
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/camanage.cgi?Action=GO_INSTKEYREG&FileName=" + certFile);
            await WaitForPageReadyAsync(page);
            return await WaitUntilUrlNotContainsAsync(page, "ACTION");
        }


        /// <summary>
        /// Uploads a file to cdkinstall.cgi on iR-ADV with the caller's content type and StoreType,
        /// plus Dummy and an empty disp field. The upload's return value is not kept. Success means
        /// the short, lower-cased file name appears in the page HTML afterwards.
        /// </summary>
        public static async Task<bool> UploadCertificateADV(IPage page, string certPath, string myContentType, string myStoreType)
        {
            var specIrAdv = new MultipartUploadSpec
            {
                Url = new Uri(Globals.HTTPCall + "/cdkinstall.cgi"),
                BoundaryValue = "---------------------------0123456789012",
                LeadingCrlfBeforeFirstBoundary = false,
                PrependTwoDashesToBoundaryDelimiter = true,  
                ExtraHeaders = "",
                FilePart = new FilePartSpec { 
                    FormFieldName = "FileName", 
                    FilePath = certPath, 
                    FileNameOverride = ToShortFileName(certPath), 
                    ContentType = myContentType 
                }
            };
            specIrAdv.Fields.Add(("StoreType", myStoreType));
            specIrAdv.Fields.Add(("Dummy", Globals.GetDummy()));
            specIrAdv.Fields.Add(("disp", ""));

            await PlaywrightMultipartUploader.UploadMultipartAsync(page, specIrAdv);
            await WaitForPageReadyAsync(page);
            string htm = await GetInnerHTMLAsync(page, 2000, true);
            // Lower-casing happens before shortening, so "Ab12.x.CER" is searched for as
            // "ab12.cer", and the search itself is case-sensitive.
            return htm.IndexOf(ToShortFileName(certPath.ToLower())) > -1;
        }

        /// <summary>
        /// Reads the iToken hidden field from the mSecurityCaInstall form and returns false if it
        /// is empty. Otherwise it posts the CA file with that token as a form field to the LBP253
        /// install CGI. Success means the short, lower-cased file name appears on the resulting
        /// page.
        /// </summary>
        public static async Task<bool> UploadCACertificateLBP253(IPage page, string certPath)
        {
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_ca_install.html");
            await WaitForPageReadyAsync(page);
            string iToken = await GetFormFieldValueAsync(page, "mSecurityCaInstall", "iToken");
            if (iToken == "") return false;
            var specLbp253Ca = new MultipartUploadSpec
            {
                Url = new Uri(Globals.HTTPCall + "/cgi/m_security_ca_install.cgi"),
                BoundaryValue = "---------------------------0123456789012",
                LeadingCrlfBeforeFirstBoundary = false,
                PrependTwoDashesToBoundaryDelimiter = true,
                ExtraHeaders = "",
                FilePart = new FilePartSpec
                {
                    FormFieldName = "upldSecCA",
                    FilePath = certPath,
                    FileNameOverride = ToShortFileName(certPath),
                    ContentType = "application/x-x509-ca-cert"
                }
            };
            specLbp253Ca.Fields.Add(("iToken", iToken));
            await PlaywrightMultipartUploader.UploadMultipartAsync(page, specLbp253Ca);
            await WaitForPageReadyAsync(page);
            string htm = await GetInnerHTMLAsync(page, 2000, true);
            return htm.IndexOf(ToShortFileName(certPath.ToLower())) > -1;
        }

        /// <summary>
        /// Works like UploadCACertificateLBP253 for the key store, using the mSecurityKeyInstall
        /// form, the upldSecKey field and the PKCS12 content type.
        /// </summary>
        public static async Task<bool> UploadCertificateLBP253(IPage page, string certPath)
        {
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_key_install.html");
            await WaitForPageReadyAsync(page);
            string iToken = await GetFormFieldValueAsync(page, "mSecurityKeyInstall", "iToken");
            if (iToken == "") return false;
            var specLbp253 = new MultipartUploadSpec
            {
                Url = new Uri(Globals.HTTPCall + "/cgi/m_security_key_install.cgi"),
                BoundaryValue = "---------------------------0123456789012",
                LeadingCrlfBeforeFirstBoundary = false,
                PrependTwoDashesToBoundaryDelimiter = true,
                ExtraHeaders = "",
                FilePart = new FilePartSpec
                {
                    FormFieldName = "upldSecKey",
                    FilePath = certPath,
                    FileNameOverride = ToShortFileName(certPath),
                    ContentType = "application/x-pkcs12"
                }
            };
            specLbp253.Fields.Add(("iToken", iToken));
            await PlaywrightMultipartUploader.UploadMultipartAsync(page, specLbp253);
            await WaitForPageReadyAsync(page);
            string htm = await GetInnerHTMLAsync(page, 2000, true);
            return htm.IndexOf(ToShortFileName(certPath.ToLower())) > -1;
        }

        /// <summary>
        /// Posts the CA file to camanageinst.cgi with StoreType CERT and the short name as
        /// FileName. It then waits for a URL containing GET_KEYREG and searches the page for the
        /// short, lower-cased file name.
        /// </summary>
        public static async Task<bool> UploadCACertificateLBP(IPage page, string certPath)
        {
            var specLbpCa = new MultipartUploadSpec
            {
                Url = new Uri(Globals.HTTPCall + "/camanageinst.cgi"),
                BoundaryValue = "---------------------------0123456789012",
                LeadingCrlfBeforeFirstBoundary = false,
                PrependTwoDashesToBoundaryDelimiter = true,
                ExtraHeaders = "",
                FilePart = new FilePartSpec
                {
                    FormFieldName = "KeyFile",
                    FilePath = certPath,
                    FileNameOverride = ToShortFileName(certPath),
                    ContentType = "application/x-x509-ca-cert"
                }
            };
            specLbpCa.Fields.Add(("StoreType", "CERT"));
            specLbpCa.Fields.Add(("FileName", ToShortFileName(certPath)));
            await PlaywrightMultipartUploader.UploadMultipartAsync(page, specLbpCa);
            await WaitForPageReadyAsync(page);
            // The HTML is read only after the device lands on the GET_KEYREG list page.
            await WaitForUrlAsync(page, "GET_KEYREG");
            string htm = await GetInnerHTMLAsync(page, 2000, true);
            return htm.IndexOf(ToShortFileName(certPath.ToLower())) > -1;
        }

        /// <summary>
        /// Works like UploadCACertificateLBP for PKCS12 files, posting to keymanageinst.cgi with
        /// StoreType PFX.
        /// </summary>
        public static async Task<bool> UploadCertificateLBP(IPage page, string certPath)
        {
            var specLbp = new MultipartUploadSpec
            {
                Url = new Uri(Globals.HTTPCall + "/keymanageinst.cgi"),
                BoundaryValue = "---------------------------0123456789012",
                LeadingCrlfBeforeFirstBoundary = false,
                PrependTwoDashesToBoundaryDelimiter = true,
                ExtraHeaders = "",
                FilePart = new FilePartSpec
                {
                    FormFieldName = "KeyFile",
                    FilePath = certPath,
                    FileNameOverride = ToShortFileName(certPath),
                    ContentType = "application/x-pkcs12"
                }
            };
            specLbp.Fields.Add(("StoreType", "PFX"));
            specLbp.Fields.Add(("FileName", ToShortFileName(certPath)));
            await PlaywrightMultipartUploader.UploadMultipartAsync(page, specLbp);
            await WaitForPageReadyAsync(page);
            await WaitForUrlAsync(page, "GET_KEYREG");
            string htm = await GetInnerHTMLAsync(page, 2000, true);
            return htm.IndexOf(ToShortFileName(certPath.ToLower())) > -1;
        }

        /// <summary>
        /// Registers an uploaded CA file on iR-ADV with a GET to cdkeycert.cgi carrying
        /// Flag=CAReg_Data. The Token is read from the SUBMIT_FORM on whatever page the preceding
        /// step left loaded. Returns true when the page, after StabilizePageAsync, contains
        /// certFile exactly as passed in.
        /// </summary>
        public static async Task<bool> RegisterCACertADV(IPage page, string certFile)
        {
            string token = await GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token");
            string tokenString = string.IsNullOrEmpty(token) ? "" : "&Token=" + token;
            string data = "FileName=#CertFile#" + "&StoreType=&Flag=CAReg_Data&PageFlag=c_crtflb.tpl&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=CAFList_Data&CoreNXPage=c_crtfls.tpl&CoreIncPartPg=c_crtfls.tpl&disp=&KeyNXAction=.%2Fcdkeycert.cgi&KeyNXFlag=CAFList_Data&KeyNXPage=c_crtfls.tpl" + "#TOKENSTRING#" + "&Dummy=" + Globals.GetDummy();
            data = data.Replace("#CertFile#", Uri.EscapeDataString(certFile));
            data = data.Replace("#TOKENSTRING#", tokenString);
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data); 
            await StabilizePageAsync(page);
            string htm = await GetInnerHTMLAsync(page);
            return htm.Contains(certFile);
        }

        /// <summary>
        /// Registers the uploaded PKCS12 file in the iR-ADV key store with name and password, then
        /// deletes the temp file. Returns true only when the file name appears on the page after
        /// registration and is absent after the delete.
        /// </summary>
        public static async Task<bool> RegisterPKCS12CertADV(IPage page, string certFile, string certName, string certPass)
        {
            string token = await GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token");
            string tokenString = string.IsNullOrEmpty(token) ? "" : "&Token=" + token;
            string data = "FileName=#CertFile#" + "&StoreType=2&RegKeyName=#CertName#&RegPassword=#CertPass#" + "&Flag=KeyReg_Data&PageFlag=c_keyflb.tpl&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=InitKReg_Data&CoreNXPage=c_keypwd.tpl&KeyNXAction=.%2Fcdkeycert.cgi&KeyNXFlag=KeyFList_Data&KeyNXPage=c_keyflb.tpl&disp=" + "#TOKENSTRING#" + "&Dummy=" + Globals.GetDummy();
            data = data.Replace("#CertFile#", Uri.EscapeDataString(certFile));
            data = data.Replace("#CertName#", Uri.EscapeDataString(certName));
            data = data.Replace("#CertPass#", Uri.EscapeDataString(certPass));
            data = data.Replace("#TOKENSTRING#", tokenString);
            await NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data); 
            await StabilizePageAsync(page);
            // The registration reloads the page, so the Token is read again before the delete
            // request.
            token = await GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token");
            tokenString = string.IsNullOrEmpty(token) ? "" : "&Token=" + token;
            string htm = await GetInnerHTMLAsync(page);
            if (htm.Contains(certFile))
            {
                // The delete request's placeholders are filled in the same way, with the token
                // string inserted as built and the file name URL-escaped.
                data = "FileName=#CertFile#" + "&StoreType=2&Flag=KeyFDel_Data&PageFlag=c_keyflb.tpl&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=KeyFList_Data&CoreNXPage=c_keyflb.tpl&CoreIncPartPg=c_keyfls.tpl&disp=" + "#TOKENSTRING#" + "&Dummy=" + Globals.GetDummy();
                data = data.Replace("#TOKENSTRING#", tokenString);
                data = data.Replace("#CertFile#", Uri.EscapeDataString(certFile));
                await NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data); await WaitForPageReadyAsync(page);
                htm = await GetInnerHTMLAsync(page);
                if (!htm.Contains(certFile))
                    return true;
            }
            return false;
        }
    }
}
