/*
 * Reads which certificates a device's web interface has bound to TLS and to IEEE 802.1X, by
 * driving a Playwright page and scraping the HTML it returns. GetActiveCertificates picks one of
 * four page layouts by Globals.iRType and walks that layout's certificate list. It opens the
 * detail view of each relevant certificate and collects the name, serial, start date, end date and
 * issuer for both uses, then returns them in one pipe-delimited string. The public static helpers
 * below parse fragments of that HTML: argument lists, table cells, several date formats, serial
 * and issuer text.
 */
using Microsoft.Playwright;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace SELDARIO
{
    internal class _GetActiveCertificates
    {
        /// <summary>
        /// Returns
        /// "TLS:name#serial#start#end#issuer|802.1X:name#serial#start#end#issuer|deviceType|serialNumber|loginMethod".
        /// Fields that are not found stay empty. When several list entries match a use, each branch
        /// overwrites the fields, so the last match processed wins.
        /// </summary>
        public static async Task<string> GetActiveCertificates(IPage page)
        {
            string certNameTLS = "", certSerialTLS = "", certEndDateTLS = "", certStartDateTLS = "", certIssuerTLS = "";
            string certName802 = "", certSerial802 = "", certEndDate802 = "", certStartDate802 = "", certIssuer802 = "";

            Globals.WriteResult("GetActiveCertificates", "reading certificate list ...");

            string DeviceType = "";
            // The title is read before any navigation, so it comes from the page the caller left
            // open. An empty result means no known keyword was found in it.
            DeviceType = await GetDeviceTypeAsync(page);
            if (Globals.iRType == "Lexmark")
            {
                // When the title matched no keyword, the type value itself is used, so the
                // device-type section is never empty in this branch.
                if (DeviceType == "") { DeviceType = "Lexmark"; }
                // ---------- get certificate information ----------
                await FH.ClickElementAsync(page, "#Settings-Network-link > a > span", 5000);
                await FH.WaitForElementAsync(page, "#\\38 021x > div > div.panel-header > span", 10000);
                string html = await FH.GetHTMLAsync(page, 2000);
                // Table rows are matched against these selected option names below. An empty
                // selection is replaced by "default", so it then matches a row with that literal
                // name.
                certNameTLS = Globals.GetLexmarkSelectedOption(html, "setting_CERT_IP_HTTPS_SELDEVCERT");
                if (certNameTLS == "") certNameTLS = "default";
                certName802 = Globals.GetLexmarkSelectedOption(html, "setting_SEC_8021X_SELECTED_DEVCERT");
                if (certName802 == "") certName802 = "default";
                await FH.ClickElementAsync(page, "#Settings-Security-link > a > span", 5000);
                await FH.WaitForElementAsync(page, "#ManageCATable > div > div.tableButtonRow > span:nth-child(1) > button > span", 15000);
                html = await FH.GetHTMLAsync(page, 2000);
                // The table is flattened into cells and read in groups of eight per row: cell 0 is
                // the certificate name, 2 the issuer common name, 3 and 4 the start and end dates.
                string[] SplitVar = HTMLTableToArray(html, "DeviceCertificatesTable", "</table>").Split('|');
                // CertCounter is the 1-based row number used in the nth-child selector. It
                // advances once per eight-cell group, whether or not the row matches.
                int CertCounter = 0;
                for (int i = 0; i <= SplitVar.Length - 1; i += 8)
                {
                    CertCounter += 1;
                    // A row can pass both this test and the 802.1X test when one certificate
                    // serves both uses. In that case it is clicked twice.
                    if (SplitVar[i] == certNameTLS)
                    {
                        certIssuerTLS = "CN=" + SplitVar[i + 2];
                        certStartDateTLS = ConvertLexDateToIntDate(SplitVar[i + 3]);
                        certEndDateTLS = ConvertLexDateToIntDate(SplitVar[i + 4]);
                        // The serial number is taken from the HTML read after clicking the row's
                        // second cell, not from the flattened table.
                        await FH.ClickElementAsync(page, "#DeviceCertificatesTable > div > div.tableHolder > table > tbody > tr:nth-child(" + CertCounter + ") > td:nth-child(2)", 1000);
                        await FH.WaitForElementAsync(page, "#downloadCert > span", 5000);
                        html = await FH.GetHTMLAsync(page, 2000);
                        certSerialTLS = ExtractLexmarkSerialNumber(html);
                    }
                    if (SplitVar[i] == certName802)
                    {
                        certIssuer802 = "CN=" + SplitVar[i + 2];
                        certStartDate802 = ConvertLexDateToIntDate(SplitVar[i + 3]);
                        certEndDate802 = ConvertLexDateToIntDate(SplitVar[i + 4]);
                        await FH.ClickElementAsync(page, "#DeviceCertificatesTable > div > div.tableHolder > table > tbody > tr:nth-child(" + CertCounter + ") > td:nth-child(2)", 1000);
                        await FH.WaitForElementAsync(page, "#downloadCert > span", 5000);
                        html = await FH.GetHTMLAsync(page, 2000);
                        certSerial802 = ExtractLexmarkSerialNumber(html);
                    }
                }
            }
            else if (Globals.iRType == "LBP253")
            {
                // Each "viewProp(" marker in the key list starts one entry, and the entry text
                // runs to the next marker.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_key.html", 30000);
                string html = await FH.GetInnerHTMLAsync(page, 2000);
                int Pos = html.IndexOf("viewProp(", StringComparison.OrdinalIgnoreCase);
                var CertTypeString = "";
                var i = 0;
                while (Pos >= 0)
                {
                    int Pos2 = html.IndexOf("viewProp(", Pos + 1, StringComparison.OrdinalIgnoreCase);
                    // The last entry has no later marker and runs to the end of the page.
                    int End = Pos2 > Pos ? Pos2 : html.Length;
                    if (End > Pos)
                    {
                        var CertString = html.Substring(Pos, End - Pos);
                        // Line breaks are removed so that the bracketed type text between "<td>["
                        // and "]</td>" is found as one piece.
                        CertString = CertString.Replace("<br>", "");
                        CertString = CertString.Replace("<BR>", "");
                        // i is reset first, so an entry whose parenthesised number does not parse
                        // submits index 0 rather than the previous entry's index.
                        i = 0;
                        int.TryParse(Globals.GetStringBetween(CertString, "(", ")", 1), out i);
                        CertTypeString = Globals.GetStringBetween(CertString, "<td>[", "]</td>", 1);
                    }
                    // ---------- get certificate information ----------
                    string FormName = await FH.GetFormNameByIndexAsync(page, 1);
                    // The entry's index is passed as form field i0004 to the form found at index
                    // 1. The HTML read afterwards is parsed as that entry's detail table.
                    await FH.FillAndSubmitFormWithOptionsAndWaitAsync(page, FormName, new Dictionary<string, string>() { { "i0004", i.ToString() } });
                    string DetailHTM = await FH.GetInnerHTMLAsync(page, 2000, false);
                    // Type text containing SSL or TLS, compared case-insensitively, marks the TLS
                    // certificate. Its name is read from the list HTML just after the marker, not
                    // from the detail page.
                    if (CertTypeString.IndexOf("SSL", StringComparison.OrdinalIgnoreCase) >= 0 || CertTypeString.IndexOf("TLS", StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        certNameTLS = Globals.GetStringBetween(html, ">", "<", Pos + 1);
                        // Detail cells used: 1 for the serial, 4 for the start date, 5 for the end
                        // date. The issuer is in cell 6 when Globals.CanonPlatform is "NCA40" and
                        // in cell 3 otherwise. Every index is length-checked, so a short table
                        // gives empty fields instead of an exception.
                        string[] SplitVar = HTMLTableToArray(DetailHTM, "PropertyListComponent", "</table>").Split('|');
                        certSerialTLS = (SplitVar.Length > 1 ? SplitVar[1] : "");
                        certStartDateTLS = (SplitVar.Length > 4 ? ConvertLBPDateToIntDate(SplitVar[4]) : "");
                        certEndDateTLS = (SplitVar.Length > 5 ? ConvertLBPDateToIntDate(SplitVar[5]) : "");
                        if (Globals.CanonPlatform == "NCA40") // LBP240 is different ...
                            certIssuerTLS = (SplitVar.Length > 6 ? SplitVar[6] : "");
                        else
                            certIssuerTLS = (SplitVar.Length > 3 ? SplitVar[3] : "");
                    }
                    // This test is independent of the TLS test, so one entry whose type text names
                    // both uses fills both sets of fields.
                    if (CertTypeString.IndexOf("IEEE 802.1X", StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        certName802 = Globals.GetStringBetween(html, ">", "<", Pos + 1);
                        string[] SplitVar = HTMLTableToArray(DetailHTM, "PropertyListComponent", "</table>").Split('|');
                        certSerial802 = (SplitVar.Length > 1 ? SplitVar[1] : "");
                        certStartDate802 = (SplitVar.Length > 4 ? ConvertLBPDateToIntDate(SplitVar[4]) : "");
                        certEndDate802 = (SplitVar.Length > 5 ? ConvertLBPDateToIntDate(SplitVar[5]) : "");
                        if (Globals.CanonPlatform == "NCA40") // LBP240 is different ...
                            certIssuer802 = (SplitVar.Length > 6 ? SplitVar[6] : "");
                        else
                            certIssuer802 = (SplitVar.Length > 3 ? SplitVar[3] : "");
                    }
                    // Every entry's detail view is opened, whether or not it matches a use, so the
                    // page returns to the list after each one.
                    await GoBackIfPossibleAsync(page);
                    // Pos2 is -1 after the last marker, which ends the loop.
                    if (Pos2 >= 0)
                        Pos = Pos2;
                    else
                        Pos = -1;
                }
            }
            else if (Globals.iRType == "iR-ADV")
            {
                Logger.Log(Globals.HTTPCall);
                // The list HTML is read once. All later offsets refer to this snapshot, even after
                // detail pages have been visited.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?Flag=KeyList_Data&PageFlag=c_keyls.tpl&Dummy=" + Globals.GetDummy(), 30000);
                string html = await FH.GetHTMLAsync(page, 2000);
                // The search string ends with a backslash, so only links whose argument list
                // starts with one are matched.
                int pos = html.IndexOf("javascript:CertificateClick(\\", StringComparison.OrdinalIgnoreCase); // finds all certificate links!
                while (pos >= 0)
                {
                    int linkPos = pos;
                    int pos2 = html.IndexOf(">", pos, StringComparison.OrdinalIgnoreCase);
                    if (pos2 > pos)
                    {
                        // The argument text runs from the marker to just before the '>', leaving
                        // out the character right before it.
                        string certClickArgument = html.Substring(pos, pos2 - pos - 1);
                        // Argument 2 is the ID used to find the link text and argument 3 holds the
                        // usage bits. For example, ('a','K1','17') gives ID K1 and certType 17,
                        // which sets both bit 1 (TLS) and bit 16 (802.1X).
                        string ID = ExtractCertClickArgument(certClickArgument, 2);
                        int certType = 0;
                        int.TryParse(ExtractCertClickArgument(certClickArgument, 3), out certType);
                        // When the third argument is missing or 0, the usage value is taken
                        // instead from the parenthesised number after the next "Draw_UseApp" that
                        // follows the link.
                        if (certType == 0)
                        {
                            int pos3 = html.IndexOf("Draw_UseApp", pos, StringComparison.OrdinalIgnoreCase);
                            if (pos3 > pos) { int.TryParse(Globals.GetStringBetween(html, "(", ")", pos3), out certType); }
                        }
                        if ((certType & 1) == 1 || (certType & 16) == 16) // valid for TLS or 802.1X!
                        {
                            // The link text lies between the '>' after the next occurrence of the
                            // ID and the following '<'. These searches move pos away from the
                            // link's start.
                            pos = html.IndexOf(ID, pos2, StringComparison.OrdinalIgnoreCase);
                            if (pos > 0)
                            {
                                pos = html.IndexOf(">", pos, StringComparison.OrdinalIgnoreCase);
                                if (pos > 0)
                                {
                                    pos2 = html.IndexOf("<", pos, StringComparison.OrdinalIgnoreCase);
                                    if (pos2 > pos)
                                    {
                                        string linkText = html.Substring((pos + 1), pos2 - pos - 1);
                                        // ---------- get certificate information ----------
                                        certClickArgument = certClickArgument.Replace("\\", "");
                                        // The text handed to FH.NavigateAndWaitAsync is the click
                                        // argument with its backslashes stripped, together with a
                                        // selector on the detail page's operation fieldset.
                                        await FH.NavigateAndWaitAsync(page, certClickArgument, 30000, "#contents > div.ContentOperation > fieldset > input");
                                        string htm = await FH.GetHTMLAsync(page, 2000);
                                        // The two bits are tested separately, so one certificate
                                        // can fill both the TLS and the 802.1X fields from the
                                        // same detail page.
                                        if ((certType & 1) == 1)
                                        {
                                            certNameTLS = linkText;
                                            certSerialTLS = ExtractCertSerialNumber(htm);
                                            certEndDateTLS = ExtractCertEndDate(htm);
                                            certStartDateTLS = ExtractCertStartDate(htm);
                                            certIssuerTLS = ExtractCertIssuer(htm);
                                        }
                                        if ((certType & 16) == 16)
                                        {
                                            certName802 = linkText;
                                            certSerial802 = ExtractCertSerialNumber(htm);
                                            certEndDate802 = ExtractCertEndDate(htm);
                                            certStartDate802 = ExtractCertStartDate(htm);
                                            certIssuer802 = ExtractCertIssuer(htm);
                                        }
                                        await GoBackIfPossibleAsync(page);
                                    }
                                }
                            }
                        }
                    }
                    // The next link is searched for after this one's start, wherever pos was left.
                    pos = html.IndexOf("javascript:CertificateClick", (linkPos + 1), StringComparison.OrdinalIgnoreCase);
                    // The first search finds any CertificateClick after linkPos. The second moves
                    // on to the next one in the backslash form, or gives -1 when none is left,
                    // which ends the loop.
                    if (pos >= 0) pos = html.IndexOf("javascript:CertificateClick(\\", pos, StringComparison.OrdinalIgnoreCase); // finds all certificate links!
                    // Task.Yield lets other queued work on the current context run between links.
                    await Task.Yield();
                }
            }
            else // imageWARE
            {
                // Each ">disp_KeyInfo" marker introduces one key. The text in its parentheses is
                // read as comma-separated ID, name and usage flags.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi", 30000);
                string html = await FH.GetInnerHTMLAsync(page, 2000);
                int Pos = html.IndexOf(">disp_KeyInfo", StringComparison.OrdinalIgnoreCase);
                while (Pos >= 0)
                {
                    // ---------- get certificate information ----------

                    string CertString = Globals.GetStringBetween(html, "(", ")", Pos + 1);
                    string[] SplitVar = CertString.Split(',');
                    string ID = (SplitVar.Length > 0 ? SplitVar[0] : "");
                    // The detail view is requested through a load_certdetail script call built
                    // from the ID, not by navigating to a URL.
                    string certClickArgument = "javascript:load_certdetail('" + ID + "')";
                    await FH.ExecuteLocalJSAsync(page, certClickArgument);
                    await FH.StabilizePageAsync(page, 10000);
                    // ---------- get certificate information ----------
                    string HTM = await FH.GetHTMLAsync(page, 2000);
                    // Detail cells used: 1 serial, 4 start, 5 end, 6 issuer. ExtractLBP312Date
                    // keeps only the text after the last '>' in a cell, and it is applied to the
                    // serial as well as to the dates.
                    string[] SplitVar2 = HTMLTableToArray(HTM, "PropertyListComponent", "</table>").Split('|');
                    // Without a third argument there are no flags, so the key fills nothing. Its
                    // detail view has still been opened and is still left via GoBack below.
                    if (SplitVar.Length > 2)
                    {
                        int flags = 0;
                        // Flags that do not parse stay 0 and match neither use. A value of 17
                        // fills both uses.
                        int.TryParse(SplitVar[2], out flags);
                        if ((flags & 1) == 1)
                        {
                            // The name comes straight from the script argument text, so &nbsp; is
                            // turned into spaces and single quotes are removed.
                            certNameTLS = SplitVar[1].Replace("&nbsp;", " ").Replace("'", "");
                            certIssuerTLS = (SplitVar2.Length > 6 ? SplitVar2[6].Trim() : "");
                            certSerialTLS = (SplitVar2.Length > 1 ? ExtractLBP312Date(SplitVar2[1]) : "");
                            certStartDateTLS = (SplitVar2.Length > 4 ? ConvertLBPDateToIntDate(ExtractLBP312Date(SplitVar2[4])) : "");
                            certEndDateTLS = (SplitVar2.Length > 5 ? ConvertLBPDateToIntDate(ExtractLBP312Date(SplitVar2[5])) : "");
                        }
                        if ((flags & 16) == 16)
                        {
                            certName802 = SplitVar[1].Replace("&nbsp;", " ").Replace("'", "");
                            certIssuer802 = (SplitVar2.Length > 6 ? SplitVar2[6].Trim() : "");
                            certSerial802 = (SplitVar2.Length > 1 ? ExtractLBP312Date(SplitVar2[1]) : "");
                            certStartDate802 = (SplitVar2.Length > 4 ? ConvertLBPDateToIntDate(ExtractLBP312Date(SplitVar2[4])) : "");
                            certEndDate802 = (SplitVar2.Length > 5 ? ConvertLBPDateToIntDate(ExtractLBP312Date(SplitVar2[5])) : "");
                        }
                    }
                    await GoBackIfPossibleAsync(page);
                    // The next marker is searched in the original list HTML, starting one past the
                    // current one.
                    Pos = html.IndexOf(">disp_KeyInfo", (Pos + 1), StringComparison.OrdinalIgnoreCase);
                }
            }
            // An empty name becomes "-" so the name field is never blank. Serial, dates and issuer
            // can still be empty.
            if (certNameTLS == "") certNameTLS = "-";
            if (certName802 == "") certName802 = "-";
            string getActiveCertificates = "TLS:" + certNameTLS + "#" + certSerialTLS + "#" + certStartDateTLS + "#" + certEndDateTLS + "#" + certIssuerTLS + "|802.1X:" + certName802 + "#" + certSerial802 + "#" + certStartDate802 + "#" + certEndDate802 + "#" + certIssuer802;
            // Line breaks are stripped only from the certificate sections, before the device type,
            // serial number and login method are appended.
            getActiveCertificates = getActiveCertificates.Replace("\r", "");
            getActiveCertificates = getActiveCertificates.Replace("\n", "");
            // An empty device type or serial number still adds a '|'. This keeps the later
            // sections at fixed positions: five sections in all, ending with Globals.LoginMethod.
            if (DeviceType != "")
            {
                getActiveCertificates = getActiveCertificates + "|" + DeviceType;
            }
            else
            {
                getActiveCertificates += "|";
            }
            if (Globals.SerialNumber != "" && Globals.SerialNumber != null)
            {
                getActiveCertificates = getActiveCertificates + "|" + Globals.SerialNumber;
            }
            else
            {
                getActiveCertificates += "|";
            }
            getActiveCertificates = getActiveCertificates + "|" + Globals.LoginMethod.ToString();
            return getActiveCertificates;
        }

        /// <summary>
        /// Goes back one history entry and waits for the load event. GoBackAsync returns null when
        /// there is nothing to go back to, and then FH.WaitForPageReadyAsync is skipped. Any
        /// exception is swallowed so the caller's loop keeps going.
        /// </summary>
        private static async Task GoBackIfPossibleAsync(IPage page)
        {
            try
            {
                var resp = await page.GoBackAsync(new PageGoBackOptions
                {
                    WaitUntil = WaitUntilState.Load
                });
                if (resp != null) await FH.WaitForPageReadyAsync(page);
            }
            catch { }
        }

        /// <summary>
        /// argNo is 1-based. The method takes the text between the first '(' and the next ')',
        /// strips backslashes and single quotes, splits on commas and trims the chosen item, so
        /// "f(\'a\', \'b\')" with argNo 2 gives "b". An argument containing ')' or ',' is cut at
        /// that character. A missing parenthesis or an out-of-range argNo gives an empty string.
        /// </summary>
        public static string ExtractCertClickArgument(string certClickArgument, int argNo)
        {
            int Pos = certClickArgument.IndexOf("(");
            if (Pos >= 0)
            {
                int Pos2 = certClickArgument.IndexOf(")", (Pos + 1));
                if (Pos2 > Pos)
                {
                    string param = certClickArgument.Substring(Pos + 1, Pos2 - Pos - 1);
                    param = param.Replace("\\", "").Replace("'", "");
                    string[] SplitVar = param.Split(',');
                    if (argNo - 1 >= 0 && (argNo - 1) < SplitVar.Length)
                        return SplitVar[argNo - 1].Trim();
                }
            }
            return "";
        }

        /// <summary>
        /// Reads up to nine characters after the '(' that follows "DFormatAfter" and drops double
        /// quotes. It prefixes "20" when the text does not already start with "20", keeps eight
        /// characters and formats them as yyyy-MM-dd. For example, "\"260814\")" becomes
        /// "260814\")", then "20260814\")", then "20260814" and finally "2026-08-14". The text must
        /// yield at least eight characters, otherwise the final Substring calls throw.
        /// </summary>
        public static string ExtractCertEndDate(string htm)
        {
            int Pos = htm.IndexOf("DFormatAfter", StringComparison.OrdinalIgnoreCase);
            if (Pos >= 0)
            {
                Pos = htm.IndexOf("(", Pos);
                if (Pos >= 0)
                {
                    string TData = htm.Substring(Pos + 1, Math.Min(9, htm.Length - Pos - 1));
                    TData = TData.Trim(); 
                    TData = TData.Replace("\"", "");
                    if (TData.StartsWith("20") == false) TData = "20" + TData;
                    TData = TData.Substring(0, Math.Min(8, TData.Length));
                    return TData.Substring(0, 4) + "-" + TData.Substring(4, 2) + "-" + TData.Substring(6, 2);
                }
            }
            return "";
        }
        /// <summary>
        /// Works the same way as ExtractCertEndDate, but keyed on "DFormatBefore"; the result is
        /// stored as the start date.
        /// </summary>
        public static string ExtractCertStartDate(string htm)
        {
            int Pos = htm.IndexOf("DFormatBefore", StringComparison.OrdinalIgnoreCase);
            if (Pos >= 0)
            {
                Pos = htm.IndexOf("(", Pos);
                if (Pos >= 0)
                {
                    string TData = htm.Substring(Pos + 1, Math.Min(9, htm.Length - Pos - 1));
                    TData = TData.Trim();
                    TData = TData.Replace("\"", "");
                    if (TData.StartsWith("20") == false) TData = "20" + TData;
                    TData = TData.Substring(0, Math.Min(8, TData.Length));
                    return TData.Substring(0, 4) + "-" + TData.Substring(4, 2) + "-" + TData.Substring(6, 2);
                }
            }
            return "";
        }

        /// <summary>
        /// The issuer is the quoted argument of the first document.writeln after
        /// "Draw_DateMsgAfter();". The '(' found is the one that opens writeln, and the text stops
        /// at the first ')', so an issuer containing ')' is cut short there.
        /// </summary>
        public static string ExtractCertIssuer(string htm)
        {
            int Pos = htm.IndexOf("Draw_DateMsgAfter();", StringComparison.OrdinalIgnoreCase);
            if (Pos >= 0)
            {
                Pos = htm.IndexOf("document.writeln(\"", Pos, StringComparison.OrdinalIgnoreCase);
                if (Pos >= 0)
                {
                    int Pos2 = htm.IndexOf("(", Pos);
                    int Pos3 = htm.IndexOf(")", Pos2 + 1);
                    if (Pos2 >= 0 && Pos3 > Pos2)
                        return htm.Substring(Pos2 + 1, Pos3 - Pos2 - 1).Replace("\"", "").Trim();
                }
            }
            return "";
        }

        /// <summary>
        /// Uses the same extraction as ExtractCertIssuer, keyed on "Draw_VersionMsg". The caller
        /// stores the result as the certificate serial number.
        /// </summary>
        public static string ExtractCertSerialNumber(string htm)
        {
            int Pos = htm.IndexOf("Draw_VersionMsg", StringComparison.OrdinalIgnoreCase);
            if (Pos >= 0)
            {
                Pos = htm.IndexOf("document.writeln(\"", Pos, StringComparison.OrdinalIgnoreCase);
                if (Pos >= 0)
                {
                    int Pos2 = htm.IndexOf("(", Pos);
                    int Pos3 = htm.IndexOf(")", Pos2 + 1);
                    if (Pos2 >= 0 && Pos3 > Pos2)
                        return htm.Substring(Pos2 + 1, Pos3 - Pos2 - 1).Replace("\"", "").Trim();
                }
            }
            return "";
        }

        /// <summary>
        /// Cuts the HTML from the first case-insensitive StartWith up to the next EndWith, with
        /// &amp;nbsp; turned into spaces. It then joins the content of every &lt;td&gt; cell with
        /// '|', so "&lt;td&gt;a&lt;/td&gt;&lt;td&gt;b&lt;/td&gt;" yields "a|b". Callers split on
        /// '|' and index cells by position, so a '|' inside a cell shifts every later index. Either
        /// marker missing gives an empty string.
        /// </summary>
        public static string HTMLTableToArray(string HTM, string StartWith, string EndWith)
        {
            string result = "";
            HTM = HTM.Replace("&nbsp;", " ");
            int Pos = HTM.ToLowerInvariant().IndexOf(StartWith.ToLowerInvariant());
            if (Pos >= 0)
            {
                int Pos2 = HTM.ToLowerInvariant().IndexOf(EndWith.ToLowerInvariant(), Pos);
                if (Pos2 > Pos)
                {
                    HTM = HTM.Substring(Pos, Pos2 - Pos);
                    // Only a bare "<td>" tag is matched, in any letter case. A cell written with
                    // attributes, such as <td class=...>, is not collected.
                    Pos = HTM.ToLowerInvariant().IndexOf("<td>");
                    while (Pos >= 0)
                    {
                        result = result + Globals.GetStringBetween(HTM, "<td>", "</td>", Pos + 1) + "|";
                        Pos = HTM.ToLowerInvariant().IndexOf("<td>", Pos + 1);
                    }
                }
            }
            // Trim last "|"
            if (result.Length > 0)
                result = result.Substring(0, result.Length - 1);
            return result;
        }

        /// <summary>
        /// Drops the two characters before the first colon, the colon itself and the six characters
        /// after it. It keeps the next five characters and parses the joined text with
        /// DateTime.Parse under the current culture, returning yyyy-MM-dd. Text with no colon, text
        /// too short for these offsets, or text that does not parse returns an empty string through
        /// the catch.
        /// </summary>
        public static string ConvertLexDateToIntDate(string LexDate)
        {
            try
            {
                int Pos = LexDate.IndexOf(":");
                if (Pos >= 0)
                {
                    string TData = LexDate.Substring(0, Pos - 2) + LexDate.Substring(Pos + 7, 5);
                    DateTime Datum = DateTime.Parse(TData);
                    return Datum.Year + "-" + Datum.Month.ToString("00") + "-" + Datum.Day.ToString("00");
                }
            }
            catch { }
            return "";
        }

        /// <summary>
        /// Skips 15 characters from the start of "Serial Number:", which is the 14-character label
        /// plus one more. It then takes the text up to the next newline, leaving out the character
        /// just before that newline, and trims it. No newline after the label gives an empty
        /// string.
        /// </summary>
        public static string ExtractLexmarkSerialNumber(string HTM)
        {
            int Pos = HTM.IndexOf("Serial Number:", StringComparison.OrdinalIgnoreCase);
            if (Pos >= 0)
            {
                Pos += 15;
                int Pos2 = HTM.IndexOf('\n', Pos);
                if (Pos2 > Pos)
                    return HTM.Substring(Pos, Pos2 - Pos - 1).Trim();
            }
            return "";
        }

        public static string ConvertLBPDateToIntDate(string LBPDate)
        {
            if (string.IsNullOrWhiteSpace(LBPDate))
                return string.Empty;

            string raw = LBPDate.Trim();

            // Common formats from Canon devices:
            //   "09 / 16 2023"  -> month, day, year
            //   "08 / 14 2026"
            //   "2026  08 / 14" -> year FIRST (see iR LCM user profile display)
            //   "2023  08 / 14"

            int day, month, year;

            // Try month / day year
            var m1 = System.Text.RegularExpressions.Regex.Match(raw, @"^(\d{1,2})\s*/\s*(\d{1,2})\s+(\d{4})$");
            if (m1.Success)
            {
                // In this pattern the first group is the month, as in "09 / 16 2023".
                month = int.Parse(m1.Groups[1].Value);
                day = int.Parse(m1.Groups[2].Value);
                year = int.Parse(m1.Groups[3].Value);
            }
            else
            {
                // Try year first: "2026  08 / 14"
                var m2 = System.Text.RegularExpressions.Regex.Match(raw, @"^(\d{4})\s+(\d{1,2})\s*/\s*(\d{1,2})$");
                if (m2.Success)
                {
                    year = int.Parse(m2.Groups[1].Value);
                    month = int.Parse(m2.Groups[2].Value);
                    day = int.Parse(m2.Groups[3].Value);
                }
                else
                {
                    // Try MM/dd/yyyy fallback
                    var m3 = System.Text.RegularExpressions.Regex.Match(
                        raw, @"^(\d{1,2})\s*/\s*(\d{1,2})\s*/\s*(\d{4})$");
                    // Text that matches none of the three patterns, such as a dash-separated date,
                    // returns an empty string.
                    if (!m3.Success)
                        return string.Empty;

                    month = int.Parse(m3.Groups[1].Value);
                    day = int.Parse(m3.Groups[2].Value);
                    year = int.Parse(m3.Groups[3].Value);
                }
            }

            // ISO 8601 is the ONLY unambiguous format — never use locale-dependent formats.
            DateTime dt;
            // This round trip rejects impossible dates, so "02 / 30 2024" returns empty. The
            // result is built from the integers, not from dt.
            if (!DateTime.TryParse(
                    string.Format("{0}-{1:D2}-{2:D2}", year, month, day),
                    out dt))
                return string.Empty;

            // For "2026  08 / 14", the second pattern gives year 2026, month 8 and day 14, and the
            // result is "2026-08-14".
            return string.Format("{0:D4}-{1:D2}-{2:D2}", year, month, day);
        }
        /// <summary>
        /// Returns the trimmed text after the last '&gt;' in a table cell, so "&lt;b&gt;2026 08 /
        /// 14" gives "2026 08 / 14". A cell with no '&gt;' gives an empty string, even if it holds
        /// plain text.
        /// </summary>
        public static string ExtractLBP312Date(string TData)
        {
            int Pos = TData.LastIndexOf(">");
            if (Pos >= 0)
            {
                return TData.Substring(Pos + 1).Trim();
            }
            return "";
        }
        /// <summary>
        /// Takes the page title after its last colon, removes &amp;nbsp;, turns non-breaking spaces
        /// (char 160) into spaces and trims. The text is returned only if it contains one of the
        /// listed keywords as a case-insensitive substring, so "Status: MF Series" gives "MF
        /// Series". Short keywords such as "iR" also match inside longer words.
        /// </summary>
        public static async Task<string> GetDeviceTypeAsync(IPage page)
        {
            string TypeString = "iR-ADV,imageFORCE,iPR,LBP,MF,i-SENSYS,iR,Lexmark";
            string[] TypeSplit = TypeString.Split(',');
            string TitleString = await page.TitleAsync();
            int Pos = TitleString.LastIndexOf(":");
            string DeviceType;
            if (Pos >= 0)
            {
                Pos += 1;
                DeviceType = TitleString.Substring(Pos);
            }
            else
            {
                DeviceType = TitleString;
            }
            DeviceType = DeviceType.Replace("&nbsp;", "");
            DeviceType = DeviceType.Replace(((char)160).ToString(), " ");
            DeviceType = DeviceType.Trim();
            for (int i = 0; i <= TypeSplit.Length - 1; i++)
            {
                if (DeviceType.IndexOf(TypeSplit[i], StringComparison.OrdinalIgnoreCase) >= 0)
                    return DeviceType;
            }
            return "";
        }
    }
}   // end namespace
