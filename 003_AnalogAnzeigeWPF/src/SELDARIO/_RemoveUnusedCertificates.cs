/*
 * Finds the device's keys that serve neither TLS nor IEEE 802.1X and deletes them one at a time
 * through the Playwright page. RemoveUnusedCertificates loops: ListUnusedAsync rereads the key
 * list after every deletion, DeleteAsync gets the first key not yet tried, and the loop ends once
 * every remaining unused key has had one attempt. Both helpers branch on Globals.iRType in the
 * same order, so the ID the list parser stores must be what the matching delete branch sends.
 * Several delete branches act on the page the list read just left open, so a delete always follows
 * a list read. A final reread decides the result and logs each key still present.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.Playwright;

namespace SELDARIO
{
    /// <summary>
    /// Deletes every key/certificate of the device that is used neither for TLS nor for 802.1X.
    /// The list is read the way _GetActiveCertificates reads it, and each key is deleted the way
    /// _RequestCSR deletes one. Returns true when the list read back afterwards holds no unused key.
    /// </summary>
    internal class _RemoveUnusedCertificates
    {
        /// <summary>
        /// Returns false when the final reread still shows an unused key, for example one the
        /// device did not remove.
        /// </summary>
        public static async Task<bool> RemoveUnusedCertificates(IPage page)
        {
            Globals.WriteResult("RemoveUnusedCertificates", "reading certificate list ...");

            // Each key is tried once, so a key the device refuses to delete ends the loop.
            var tried = new HashSet<string>();
            while (true)
            {
                // The list is reread each pass, so the key chosen always comes from the device's
                // current state rather than a list taken before earlier deletions.
                List<(string ID, string Name, int Flags)> unused = await ListUnusedAsync(page);
                // Keys already attempted are dropped: with unused keys A and B where A survives
                // its deletion, pass two picks B, pass three finds only A, removes it and breaks.
                unused.RemoveAll(k => tried.Contains(k.ID));
                if (unused.Count == 0)
                    break;

                // Only the first remaining key is deleted per pass; the others wait for the next
                // reread.
                var key = unused[0];
                tried.Add(key.ID);
                Globals.WriteResult("RemoveUnusedCertificates", "deleting '" + key.Name + "' ...");
                // DeleteAsync reports no outcome, so whether the key is gone is learned only from
                // the next list read.
                await DeleteAsync(page, key.ID, key.Name, key.Flags);
            }

            // The tried set is not applied here, so every key that survived its deletion attempt
            // is logged and makes the result false.
            List<(string ID, string Name, int Flags)> left = await ListUnusedAsync(page);
            foreach (var k in left)
                Logger.Log("Could not delete '" + k.Name + "'.");
            return left.Count == 0;
        }

        /// <summary>
        /// Keys with neither the TLS (1) nor the 802.1X (16) use. ID is what the delete request
        /// needs: the key id, or the certificate name on Lexmark.
        /// </summary>
        private static async Task<List<(string ID, string Name, int Flags)>> ListUnusedAsync(IPage page)
        {
            // Each entry holds the ID for the delete request, a name for the log (and, in the
            // first branch, for finding the row to click) and the use flags.
            var keys = new List<(string ID, string Name, int Flags)>();

            // This branch clicks through the web UI instead of loading URLs: it reads the selected
            // TLS and 802.1X certificate names on the network page, then lists the certificates on
            // the security page, which DeleteAsync then works on.
            if (Globals.iRType == "Lexmark")
            {
                await FH.ClickElementAsync(page, "#Settings-Network-link > a > span", 5000);
                await FH.WaitForElementAsync(page, "#\\38 021x > div > div.panel-header > span", 10000);
                string html = await FH.GetHTMLAsync(page, 2000);
                string certNameTLS = Globals.GetLexmarkSelectedOption(html, "setting_CERT_IP_HTTPS_SELDEVCERT");
                // An empty selection is treated as "default", a name the filter below keeps
                // anyway.
                if (certNameTLS == "") certNameTLS = "default";
                string certName802 = Globals.GetLexmarkSelectedOption(html, "setting_SEC_8021X_SELECTED_DEVCERT");
                if (certName802 == "") certName802 = "default";
                await FH.ClickElementAsync(page, "#Settings-Security-link > a > span", 5000);
                await FH.WaitForElementAsync(page, "#ManageCATable > div > div.tableButtonRow > span:nth-child(1) > button > span", 15000);
                html = await FH.GetHTMLAsync(page, 2000);
                string[] SplitVar = _GetActiveCertificates.HTMLTableToArray(html, "DeviceCertificatesTable", "</table>").Split('|');
                // The table arrives as '|'-separated cells, eight per row with the name first; the
                // bound skips a partial trailing row, e.g. 17 cells give rows at 0 and 8 only.
                for (int i = 0; i + 7 <= SplitVar.Length - 1; i += 8)
                {
                    string name = SplitVar[i];
                    // The flags use the same bit values the other branches read: 1 for the
                    // selected TLS certificate, 16 for the selected 802.1X one.
                    int flags = (name == certNameTLS ? 1 : 0) | (name == certName802 ? 16 : 0);
                    // The device's own default certificate stays.
                    if (flags == 0 && name != "" && name != "default")
                        keys.Add((name, name, flags));
                }
            }
            else if (Globals.iRType == "LBP253")
            {
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/m_security_key.html", 30000);
                string html = await FH.GetInnerHTMLAsync(page, 2000);
                // Each key's markup starts at a viewProp( call, and the text up to the next such
                // call, or to the end for the last key, is that key's segment.
                int Pos = html.IndexOf("viewProp(", StringComparison.OrdinalIgnoreCase);
                while (Pos >= 0)
                {
                    int Pos2 = html.IndexOf("viewProp(", Pos + 1, StringComparison.OrdinalIgnoreCase);
                    // When no further call exists, Pos2 is -1, so the last segment runs to the end
                    // of the html and the loop then stops with Pos = -1.
                    string CertString = Pos2 > Pos ? html.Substring(Pos, Pos2 - Pos) : html.Substring(Pos);
                    // Line breaks are removed so the bracketed use text can be matched as one
                    // piece.
                    CertString = CertString.Replace("<br>", "").Replace("<BR>", "");
                    string id = Globals.GetStringBetween(CertString, "(", ")", 1);
                    string CertTypeString = Globals.GetStringBetween(CertString, "<td>[", "]</td>", 1);
                    // The name is searched in the whole html, as the first text between '>' and
                    // '<' after the call's start.
                    string name = Globals.GetStringBetween(html, ">", "<", Pos + 1);
                    // A key counts as used when its use text mentions SSL, TLS or IEEE 802.1X,
                    // compared case-insensitively; this page gives no numeric flags, so 0 is
                    // stored.
                    bool used = CertTypeString.IndexOf("SSL", StringComparison.OrdinalIgnoreCase) >= 0
                        || CertTypeString.IndexOf("TLS", StringComparison.OrdinalIgnoreCase) >= 0
                        || CertTypeString.IndexOf("IEEE 802.1X", StringComparison.OrdinalIgnoreCase) >= 0;
                    if (!used && id != "")
                        keys.Add((id, name, 0));
                    Pos = Pos2;
                }
            }
            else if (Globals.iRType == "iR-ADV")
            {
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?Flag=KeyList_Data&PageFlag=c_keyls.tpl&Dummy=" + Globals.GetDummy(), 30000);
                string html = await FH.GetHTMLAsync(page, 2000);
                // Each key appears as a CertificateClick link whose argument text runs to the next
                // '>'; pos2 - pos - 1 leaves out the character just before it.
                int pos = html.IndexOf("javascript:CertificateClick(\\", StringComparison.OrdinalIgnoreCase);
                while (pos >= 0)
                {
                    int pos2 = html.IndexOf(">", pos, StringComparison.OrdinalIgnoreCase);
                    if (pos2 > pos)
                    {
                        string certClickArgument = html.Substring(pos, pos2 - pos - 1);
                        // Argument 2 is the key ID and argument 3 its use flags; a missing or
                        // non-numeric third argument leaves certType at 0.
                        string ID = _GetActiveCertificates.ExtractCertClickArgument(certClickArgument, 2);
                        int certType = 0;
                        int.TryParse(_GetActiveCertificates.ExtractCertClickArgument(certClickArgument, 3), out certType);
                        if (certType == 0)
                        {
                            // With no flags in the link, they are parsed from the parentheses of
                            // the next Draw_UseApp call after it.
                            int pos3 = html.IndexOf("Draw_UseApp", pos, StringComparison.OrdinalIgnoreCase);
                            if (pos3 > pos) { int.TryParse(Globals.GetStringBetween(html, "(", ")", pos3), out certType); }
                        }
                        string name = "";
                        // The name is the first text between tags after the next occurrence of the
                        // ID, searched from the end of the link.
                        int pos4 = html.IndexOf(ID, pos2, StringComparison.OrdinalIgnoreCase);
                        if (pos4 > 0) name = Globals.GetStringBetween(html, ">", "<", pos4 + 1);
                        // Bit 1 is TLS and bit 16 is IEEE 802.1X, so flags 17 or 16 keep a key
                        // while 4 lets it be deleted; certType is kept because the delete request
                        // sends it as DefaultId.
                        if ((certType & 1) == 0 && (certType & 16) == 0 && ID != "")
                            keys.Add((ID, name, certType));
                    }
                    pos = html.IndexOf("javascript:CertificateClick(\\", pos + 1, StringComparison.OrdinalIgnoreCase);
                }
            }
            else
            {
                // Every other device type is read from keymanage.cgi, where each key is a
                // disp_KeyInfo call whose first three arguments are ID, name and flags.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi", 30000);
                string html = await FH.GetInnerHTMLAsync(page, 2000);
                int Pos = html.IndexOf(">disp_KeyInfo", StringComparison.OrdinalIgnoreCase);
                while (Pos >= 0)
                {
                    string[] SplitVar = Globals.GetStringBetween(html, "(", ")", Pos + 1).Split(',');
                    // Calls with fewer than three arguments are skipped, and flags that do not
                    // parse stay 0 and count as unused.
                    if (SplitVar.Length > 2)
                    {
                        int flags = 0;
                        int.TryParse(SplitVar[2].Trim(), out flags);
                        if ((flags & 1) == 0 && (flags & 16) == 0)
                            keys.Add((SplitVar[0].Trim(), SplitVar[1].Replace("&nbsp;", " ").Replace("'", ""), flags));
                    }
                    Pos = html.IndexOf(">disp_KeyInfo", Pos + 1, StringComparison.OrdinalIgnoreCase);
                }
            }

            return keys;
        }

        private static async Task DeleteAsync(IPage page, string id, string name, int flags)
        {
            if (Globals.iRType == "Lexmark")
            {
                // The row is found by its visible name, then the delete button and the popup's
                // confirm button are clicked, with a pause after each click; the wait for the
                // generate button marks the list being shown again.
                await FH.ClickTDContainingTextAsync(page, name);
                await Task.Delay(1000);
                await FH.ClickElementAsync(page, "#DeleteCert");
                await Task.Delay(1000);
                await FH.ClickElementAsync(page, "body > div.popup > div.popup-buttonrow > button.squared.popup-button.popup2.popup-2");
                await FH.WaitForElementAsync(page, "button[data-popupcontent=GenerateNewCertificate]");
            }
            else if (Globals.iRType == "LBP253")
            {
                // The form is taken from the key list page that ListUnusedAsync loaded just
                // before, with field i0008 set to the key ID.
                var formName = await FH.GetFormNameByIndexAsync(page, 4);
                await FH.FillAndSubmitFormWithOptionsAndWaitAsync(page, formName,
                    new Dictionary<string, string> { { "i0008", id } },
                    null, null, false, 3000, true, false, null);
                await FH.WaitForPageReadyAsync(page);
            }
            else if (Globals.iRType == "iR-ADV")
            {
                // The Token is read from the key list page that the preceding list read loaded.
                string token = await FH.GetFormFieldValueAsync(page, "SUBMIT_FORM", "Token");
                string data = "Flag=KeyDel_Data&PageFlag=c_keylb.tpl&FuncTypeFlag=&CoreNXAction=.%2Fcdkeycert.cgi&CoreNXFlag=KeyList_Data&CoreNXPage=c_keyls.tpl&CoreIncPartPg=c_keyls.tpl&disp=&Dummy=$DUMMY$" +
                    "&Token=$TOKEN$&KeyCertId=$ID$&DefaultId=$FLAGS$&CertFlag=0&KeyStatus=0&KeyUsage=0&StoreType=&DfltKeyId=$ID$&FuncPecId=" +
                    "&PreInstFlg=false&KeyNXAction=.%2Fcdkeycert.cgi&KeyNXFlag=KeyList_Data&KeyNXPage=c_keyls.tpl";
                data = data.Replace("$DUMMY$", Globals.GetDummy());
                data = data.Replace("$TOKEN$", token);
                data = data.Replace("$FLAGS$", flags.ToString());
                // $ID$ is replaced last and fills both KeyCertId and DfltKeyId, while the flags
                // read from the list go into DefaultId.
                data = data.Replace("$ID$", id);
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/cdkeycert.cgi?" + data);
                await FH.StabilizePageAsync(page, timeoutMs: 10000, ignoreNavErrors: true);
            }
            else
            {
                // The delete is a single GET, and the wait for disp_KeyInfo( marks the key list
                // being shown again.
                await FH.NavigateAndWaitAsync(page, Globals.HTTPCall + "/keymanage.cgi?Action=GO_KEY_KEYDEL&KeyID=" + id);
                await FH.WaitForTextInInnerHtmlAsync(page, "disp_KeyInfo(");
            }
        }
    }
}
