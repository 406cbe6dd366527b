/*
 * Wraps Playwright page calls for the device web pages into helpers that log failures and answer
 * false or "" instead of throwing, unless throwOnError is set. The form helpers run page scripts
 * that begin with the shared FieldJs functions, so fields are found and set the same way, by name
 * or id. Every helper that may navigate (clicks, scripts, submits) runs its action through
 * RunAndSettleAsync. It tags the current document, watches 500 ms for a main-frame navigation,
 * then polls until an untagged, complete document is in place. PollAsync and ReadAsync are the
 * retry loops under the waits and reads, and they treat errors from a page being replaced as "not
 * yet".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Playwright;

namespace SELDARIO
{
    /// <summary>
    /// Page helpers for the device web pages. Forms are found by name or id (document.forms[...]);
    /// the "inner HTML" is document.body.innerHTML, the "HTML" the whole document. Helpers that
    /// may start a navigation (scripts, clicks, submits) wait until the new page has loaded.
    /// Failures are logged and returned as false or "" unless throwOnError asks for an exception.
    /// </summary>
    public static class FH
    {
        /// <summary>
        /// Shared page functions: field(f, name) lists the form's controls of that name;
        /// setv(els, v) sets text, select, radio and checkbox controls and fires their events;
        /// getv(els) reads them back ("true"/"false" for a single checkbox, the checked value of a
        /// radio group).
        /// </summary>
        private const string FieldJs = @"
            const form = n => n == null ? document : (document.forms[n] || null);
            const field = (f, name) => f === document ? Array.from(document.getElementsByName(name)) : Array.from(f.elements).filter(e => e.name === name || e.id === name);
            const on = v => v === true || ['1', 'true', 'on'].includes(String(v).toLowerCase());
            const fire = e => { e.dispatchEvent(new Event('input', { bubbles: true })); e.dispatchEvent(new Event('change', { bubbles: true })); };
            const setv = (els, v) => {
                for (const e of els) {
                    if (e.type === 'checkbox') e.checked = on(v);
                    else if (e.type === 'radio') e.checked = (e.value === String(v));
                    else if (e.tagName === 'SELECT') {
                        const o = Array.from(e.options).find(o => o.value === String(v)) || Array.from(e.options).find(o => o.text.trim() === String(v));
                        if (o) e.value = o.value; else e.value = String(v);
                    }
                    else e.value = String(v);
                    fire(e);
                }
            };
            const getv = els => {
                if (els.length === 1 && els[0].type === 'checkbox') return els[0].checked ? 'true' : 'false';
                if (els.some(e => e.type === 'radio')) { const c = els.find(e => e.checked); return c ? c.value : ''; }
                return els.length ? String(els[0].value) : null;
            };";

        // ---------------------------------------------------------------- navigate and wait

        /// <summary>
        /// Opens url and waits for its load event, then for waitForSelector when given. A
        /// "javascript:" url is run as a script of the current page.
        /// </summary>
        public static async Task<bool> NavigateAndWaitAsync(IPage page, string url, int timeoutMs = 30000, string waitForSelector = null)
        {
            try
            {
                // Leading blanks are ignored when looking for the prefix; ExecuteLocalJSAsync
                // trims again and drops the prefix itself, and it waits its own fixed 30 s rather
                // than timeoutMs.
                if (url.TrimStart().StartsWith("javascript:", StringComparison.OrdinalIgnoreCase))
                {
                    if (!await ExecuteLocalJSAsync(page, url)) return false;
                }
                else
                {
                    // GotoAsync waits for the load event, so a redirect chain is followed to its
                    // final page before the selector wait starts.
                    await page.GotoAsync(url, new PageGotoOptions { Timeout = timeoutMs, WaitUntil = WaitUntilState.Load });
                }
                // The selector wait gets a fresh full timeoutMs, so the total can reach twice
                // timeoutMs.
                if (!string.IsNullOrEmpty(waitForSelector))
                    return await WaitForElementAsync(page, waitForSelector, timeoutMs);
                return true;
            }
            catch (Exception ex)
            {
                // Only the first line of the message is logged, which keeps each log entry on one
                // line.
                Logger.Log("Navigation failed: " + ex.Message.Split('\n')[0]);
                return false;
            }
        }

        /// <summary>
        /// Waits (up to 30 s) until the current document has loaded completely.
        /// </summary>
        public static async Task WaitForPageReadyAsync(IPage page)
        {
            const int timeoutMs = 30000;
            // A timeout here is swallowed; the readyState poll below is what decides, and it also
            // covers a document that was replaced meanwhile.
            try { await page.WaitForLoadStateAsync(LoadState.Load, new PageWaitForLoadStateOptions { Timeout = timeoutMs }); }
            catch { }
            // Evaluation errors while a new document takes over count as not complete; the method
            // returns without telling whether the poll timed out.
            await PollAsync(async () => await page.EvaluateAsync<string>("() => document.readyState") == "complete", timeoutMs);
        }

        /// <summary>
        /// Lets the page settle: loaded and its body unchanged between two looks 200 ms apart.
        /// Errors from a navigation still in progress end the wait unless ignoreNavErrors is set.
        /// </summary>
        public static async Task<bool> StabilizePageAsync(IPage page, int timeoutMs = 10000, bool throwOnError = false, bool ignoreNavErrors = false)
        {
            var end = DateTime.UtcNow.AddMilliseconds(timeoutMs);
            // -1 can never match a real length, so the first look only records a baseline and the
            // earliest success comes on the second look.
            int lastLength = -1;
            string lastUrl = null;
            string lastError = "";
            while (DateTime.UtcNow < end)
            {
                try
                {
                    // The remaining time is clamped to at least 1 ms because a Playwright timeout
                    // of 0 means no limit.
                    await page.WaitForLoadStateAsync(LoadState.Load, new PageWaitForLoadStateOptions { Timeout = Math.Max(1, (int)(end - DateTime.UtcNow).TotalMilliseconds) });
                    int length = await page.EvaluateAsync<int>("() => document.readyState === 'complete' && document.body ? document.body.innerHTML.length : -1");
                    // Example: a first look reads 5120 at url A, and 200 ms later it reads 5120
                    // again at A, so the page counts as settled. A changed length, a changed URL,
                    // or an incomplete document (-1) starts the comparison over.
                    if (length >= 0 && length == lastLength && page.Url == lastUrl)
                        return true;
                    lastLength = length;
                    lastUrl = page.Url;
                }
                catch (Exception ex)
                {
                    lastError = ex.Message.Split('\n')[0];
                    // Timeouts are always retried, since the deadline loop ends them anyway; other
                    // errors end the wait at once unless ignoreNavErrors is set.
                    if (!ignoreNavErrors && !(ex is TimeoutException))
                    {
                        if (throwOnError) throw;
                        Logger.Log("Page did not settle: " + lastError);
                        return false;
                    }
                    // After an error the baseline is cleared, so two more matching looks are
                    // needed.
                    lastLength = -1;
                }
                await Task.Delay(200);
            }
            // The last error is added to the message so a timeout caused by repeated navigation
            // errors still shows why.
            if (throwOnError) throw new TimeoutException("Page did not settle within " + timeoutMs + " ms. " + lastError);
            return false;
        }

        // ---------------------------------------------------------------- read the page

        /// <summary>
        /// The whole document's HTML, read within timeoutMs (a navigation in progress is waited for).
        /// </summary>
        public static async Task<string> GetHTMLAsync(IPage page, int timeoutMs = 2000)
        {
            // ContentAsync gives the serialized whole document; null means every try within
            // timeoutMs failed, and callers then receive "".
            string html = await ReadAsync(page, async () => await page.ContentAsync(), timeoutMs);
            if (html == null) Logger.Log("Could not read the page.");
            return html ?? "";
        }

        /// <summary>
        /// document.body.innerHTML, read within timeoutMs (a navigation in progress is waited for).
        /// </summary>
        public static async Task<string> GetInnerHTMLAsync(IPage page, int timeoutMs = 2000, bool throwOnError = false)
        {
            // A document without a body falls back to the root element's inner HTML, so the result
            // is still markup and not "".
            string html = await ReadAsync(page, async () => await page.EvaluateAsync<string>("() => document.body ? document.body.innerHTML : document.documentElement.innerHTML"), timeoutMs);
            if (html == null)
            {
                // Only this reader can throw; GetHTMLAsync always falls back to "".
                if (throwOnError) throw new PlaywrightException("Could not read the page " + page.Url + ".");
                Logger.Log("Could not read the page.");
                return "";
            }
            return html;
        }

        public static async Task<string> GetCookieValueAsync(IPage page, string url, string cookieName)
        {
            try
            {
                // Cookies are read from the browser context, so cookies set by other pages of the
                // same context are seen too.
                var cookies = await page.Context.CookiesAsync(new[] { url });
                var cookie = cookies.FirstOrDefault(c => c.Name == cookieName);
                // A missing cookie and an empty cookie both give "".
                return cookie != null ? cookie.Value : "";
            }
            catch (Exception ex)
            {
                Logger.Log("Cookie '" + cookieName + "' not read: " + ex.Message.Split('\n')[0]);
                return "";
            }
        }

        public static async Task<string> GetFirstTextAreaValueAsync(IPage page)
        {
            // Only the first textarea in document order is read; none, or any error, gives "".
            try { return await page.EvaluateAsync<string>("() => { const t = document.querySelector('textarea'); return t ? t.value : ''; }") ?? ""; }
            catch { return ""; }
        }

        /// <summary>
        /// Name (or id) of document.forms[index]; "" when there is no such form.
        /// </summary>
        public static async Task<string> GetFormNameByIndexAsync(IPage page, int index)
        {
            try
            {
                // The name attribute wins over the id; an index past the last form gives "".
                return await page.EvaluateAsync<string>("i => { const f = document.forms[i]; return f ? (f.getAttribute('name') || f.id || '') : ''; }", index) ?? "";
            }
            catch { return ""; }
        }

        public static async Task<bool> FindTDAsync(IPage page, string text)
        {
            // HasTextString matches a case-insensitive substring, so a cell whose text only
            // contains the given text also counts.
            try { return await page.Locator("td", new PageLocatorOptions { HasTextString = text }).CountAsync() > 0; }
            catch { return false; }
        }

        // ---------------------------------------------------------------- click and run scripts

        public static async Task<bool> ClickElementAsync(IPage page, string selector, int timeoutMs = 10000)
        {
            // timeoutMs limits only the click itself; waiting for a page it opens has its own
            // fixed 30 s.
            return await RunAndSettleAsync(page, async () => await page.ClickAsync(selector, new PageClickOptions { Timeout = timeoutMs }), "Click on '" + selector + "'", 30000);
        }

        /// <summary>
        /// Clicks the first link whose href contains hrefPart.
        /// </summary>
        public static async Task<bool> ClickElementByHREFAsync(IPage page, string hrefPart)
        {
            bool found = false;
            bool ok = await RunAndSettleAsync(page, async () =>
            {
                // The match is against the raw href attribute, not the resolved URL, and is
                // case-sensitive; the first matching link in document order is clicked.
                found = await page.EvaluateAsync<bool>("p => { const a = Array.from(document.querySelectorAll('a[href]')).find(a => a.getAttribute('href').includes(p)); if (!a) return false; a.click(); return true; }", hrefPart);
            }, "Click on link '" + hrefPart + "'", 30000);
            // found is set inside the action, so it is only true when the script found and clicked
            // a link.
            if (!found) Logger.Log("No link with '" + hrefPart + "'.");
            // True needs both a link and a page that settled after it.
            return ok && found;
        }

        public static async Task<bool> ClickTDContainingTextAsync(IPage page, string text)
        {
            // First picks the earliest cell in document order, so an outer cell whose nested table
            // holds the text is clicked before the inner cell.
            return await RunAndSettleAsync(page, async () => await page.Locator("td", new PageLocatorOptions { HasTextString = text }).First.ClickAsync(new LocatorClickOptions { Timeout = 10000 }), "Click on cell '" + text + "'", 30000);
        }

        /// <summary>
        /// Runs a script of the page (a leading "javascript:" is dropped), as a link would.
        /// </summary>
        public static async Task<bool> ExecuteLocalJSAsync(IPage page, string script)
        {
            // Example: "  javascript:doIt('x')" becomes "doIt('x')" before it runs.
            string js = script.Trim();
            if (js.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase))
                js = js.Substring("javascript:".Length);
            // (0, eval) is an indirect eval, so the script runs in the page's global scope like a
            // javascript: link.
            return await RunAndSettleAsync(page, async () => await page.EvaluateAsync("s => { (0, eval)(s); }", js), "Script '" + js + "'", 30000);
        }

        // ---------------------------------------------------------------- forms

        public static async Task<bool> FillAndSubmitFormAndWaitAsync(IPage page, string formName, Dictionary<string, string> values, bool submit = true)
        {
            return await FillFormAsync(page, formName, values, 30000, submit);
        }

        /// <summary>
        /// Fills the form's fields (values) and submits it, waiting for the new page's load. The
        /// callers pass no checkboxes, select options or other options than the timeout.
        /// </summary>
        public static async Task<bool> FillAndSubmitFormWithOptionsAndWaitAsync(IPage page, string formName, Dictionary<string, string> values,
            Dictionary<string, bool> checkboxes = null, Dictionary<string, string> selectOptions = null, bool addMissingFields = false,
            int timeoutMs = 30000, bool waitForNavigation = true, bool throwOnError = false, string waitForSelector = null)
        {
            // Forwards only values and timeoutMs, always with submit on.
            return await FillFormAsync(page, formName, values, timeoutMs, true);
        }

        private static async Task<bool> FillFormAsync(IPage page, string formName, Dictionary<string, string> values, int timeoutMs, bool submit)
        {
            string missing;
            try
            {
                // The page script returns null when the form does not exist or formName is null,
                // because form(null) is the whole document. Otherwise it returns the comma-joined
                // keys that matched no field, and "" when all matched. Each matched field fires
                // input and change so the page's own handlers react.
                missing = await page.EvaluateAsync<string>("a => {" + FieldJs + @"
                    const f = form(a.n);
                    if (!f || f === document) return null;
                    const missing = [];
                    for (const k of Object.keys(a.v)) {
                        const els = field(f, k);
                        if (!els.length) { missing.push(k); continue; }
                        setv(els, a.v[k]);
                    }
                    return missing.join(',');
                }", new { n = formName, v = values });
            }
            catch (Exception ex)
            {
                Logger.Log("Form '" + formName + "' not filled: " + ex.Message.Split('\n')[0]);
                return false;
            }
            if (missing == null)
            {
                Logger.Log("Form '" + formName + "' not found.");
                return false;
            }
            // Missing fields are only logged: for example, values user, pass and remember on a
            // form without remember fill the two others and still submit.
            if (missing != "")
                Logger.Log("Form '" + formName + "' has no field(s) " + missing + ".");

            // Without submit the page is left unchanged apart from the filled fields, and no
            // navigation is waited for.
            if (!submit) return true;
            return await SubmitAsync(page, formName, timeoutMs);
        }

        public static async Task<bool> SubmitFormAndWaitAsync(IPage page, string formName)
        {
            return await SubmitAsync(page, formName, 30000);
        }

        public static async Task<string> GetFormFieldValueAsync(IPage page, string formName, string fieldName, bool throwOnError = false)
        {
            try
            {
                // With formName null the field is looked up by name in the whole document; null
                // comes back when the form or field is missing.
                string value = await page.EvaluateAsync<string>("a => {" + FieldJs + @"
                    const f = form(a.n);
                    if (!f) return null;
                    return getv(field(f, a.k));
                }", new { n = formName, k = fieldName });
                // A single checkbox reads "true" or "false", a radio group the checked value or ""
                // when none is checked.
                if (value != null) return value;
                // The catch below is filtered on !throwOnError, so this exception reaches the
                // caller.
                if (throwOnError) throw new PlaywrightException("Field '" + fieldName + "' not found in form '" + formName + "'.");
                return "";
            }
            catch (Exception ex) when (!throwOnError)
            {
                Logger.Log("Field '" + fieldName + "' not read: " + ex.Message.Split('\n')[0]);
                return "";
            }
        }

        public static async Task<bool> SetFormFieldValueAsync(IPage page, string formName, string fieldName, string value, bool throwOnError = false)
        {
            try
            {
                // setv sets every matching element; in a radio group only the button whose value
                // equals the text is checked, and the others are cleared.
                bool ok = await page.EvaluateAsync<bool>("a => {" + FieldJs + @"
                    const f = form(a.n);
                    if (!f) return false;
                    const els = field(f, a.k);
                    if (!els.length) return false;
                    setv(els, a.v);
                    return true;
                }", new { n = formName, k = fieldName, v = value });
                // A missing form and a missing field both give false and the same message.
                if (!ok)
                {
                    if (throwOnError) throw new PlaywrightException("Field '" + fieldName + "' not found in form '" + formName + "'.");
                    Logger.Log("Field '" + fieldName + "' not found in form '" + formName + "'.");
                }
                return ok;
            }
            catch (Exception ex) when (!throwOnError)
            {
                Logger.Log("Field '" + fieldName + "' not set: " + ex.Message.Split('\n')[0]);
                return false;
            }
        }

        public static async Task<bool> GetCheckboxValueAsync(IPage page, string selector)
        {
            // A missing element reads as unchecked, just like a cleared checkbox.
            try { return await page.EvaluateAsync<bool>("s => { const e = document.querySelector(s); return !!(e && e.checked); }", selector); }
            catch (Exception ex)
            {
                Logger.Log("Checkbox '" + selector + "' not read: " + ex.Message.Split('\n')[0]);
                return false;
            }
        }

        /// <summary>
        /// formName null looks the field up in the whole document.
        /// </summary>
        public static async Task<bool> GetCheckboxValueAsync(IPage page, string formName, string fieldName, bool throwOnError = false)
        {
            // Only a single checkbox yields "true"; with several same-named fields the first one's
            // value is compared instead.
            return await GetFormFieldValueAsync(page, formName, fieldName, throwOnError) == "true";
        }

        public static async Task<bool> SetCheckboxValueAsync(IPage page, string selector, bool value)
        {
            // "true" and "false" map to checked and unchecked through on() in FieldJs; for a text
            // input they become its value.
            return await SetElementValueAsync(page, selector, value ? "true" : "false");
        }

        /// <summary>
        /// formName null looks the field up in the whole document.
        /// </summary>
        public static async Task<bool> SetCheckboxValueAsync(IPage page, string formName, string fieldName, bool value, bool throwOnError = false)
        {
            return await SetFormFieldValueAsync(page, formName, fieldName, value ? "true" : "false", throwOnError);
        }

        /// <summary>
        /// Sets an input's value, or picks a select's option by value or text.
        /// </summary>
        public static async Task<bool> SetElementValueAsync(IPage page, string selector, string value)
        {
            try
            {
                // A select gets the option whose value matches, else the one whose trimmed text
                // matches, else its value is set to the text as is.
                bool ok = await page.EvaluateAsync<bool>("a => {" + FieldJs + @"
                    const e = document.querySelector(a.s);
                    if (!e) return false;
                    setv([e], a.v);
                    return true;
                }", new { s = selector, v = value });
                if (!ok) Logger.Log("Element '" + selector + "' not found.");
                return ok;
            }
            catch (Exception ex)
            {
                Logger.Log("Element '" + selector + "' not set: " + ex.Message.Split('\n')[0]);
                return false;
            }
        }

        // ---------------------------------------------------------------- wait for things

        public static async Task<bool> WaitForElementAsync(IPage page, string selector, int timeoutMs = 10000)
        {
            try
            {
                // Attached only needs the element in the DOM; it may still be hidden.
                await page.WaitForSelectorAsync(selector, new PageWaitForSelectorOptions { Timeout = timeoutMs, State = WaitForSelectorState.Attached });
                return true;
            }
            catch (Exception ex)
            {
                Logger.Log("Element '" + selector + "' did not appear: " + ex.Message.Split('\n')[0]);
                return false;
            }
        }

        public static async Task<bool> WaitForFormAsync(IPage page, string formName, int timeoutMs = 10000)
        {
            // document.forms[n] matches a form by name or id; a timeout is not logged here.
            return await PollAsync(async () => await page.EvaluateAsync<bool>("n => !!document.forms[n]", formName), timeoutMs);
        }

        /// <summary>
        /// Waits (up to 30 s) until the page's URL contains urlPart (case is ignored).
        /// </summary>
        public static async Task<bool> WaitForUrlAsync(IPage page, string urlPart)
        {
            // The match is a case-insensitive substring of the current URL, checked every 100 ms.
            bool ok = await PollAsync(() => Task.FromResult(page.Url.IndexOf(urlPart, StringComparison.OrdinalIgnoreCase) >= 0), 30000);
            if (!ok) Logger.Log("URL did not reach '" + urlPart + "': " + page.Url);
            return ok;
        }

        public static async Task<bool> WaitForTextInInnerHtmlAsync(IPage page, string text)
        {
            // The search runs on serialized markup, so text the page escapes (such as & as &amp;)
            // must be passed in its escaped form.
            bool ok = await PollAsync(async () => (await page.EvaluateAsync<string>("() => document.body ? document.body.innerHTML : ''")).Contains(text), 30000);
            if (!ok) Logger.Log("Text '" + text + "' did not appear.");
            return ok;
        }

        // ---------------------------------------------------------------- internals

        /// <summary>
        /// Polls cond every 100 ms until it is true or timeoutMs has passed; errors (such as a
        /// navigation replacing the page) count as false.
        /// </summary>
        internal static async Task<bool> PollAsync(Func<Task<bool>> cond, int timeoutMs)
        {
            var end = DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (true)
            {
                // Errors count as false, so a page being replaced only delays the result.
                try { if (await cond()) return true; }
                catch { }
                // The deadline is checked after each try, so cond runs at least once even with a
                // timeout of 0.
                if (DateTime.UtcNow >= end) return false;
                await Task.Delay(100);
            }
        }

        private static async Task<string> ReadAsync(IPage page, Func<Task<string>> read, int timeoutMs)
        {
            var end = DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (true)
            {
                try
                {
                    // Waits for DOMContentLoaded with what is left of the deadline (at least 1 ms,
                    // since 0 would mean no limit) so the read does not hit a document that is
                    // still being replaced.
                    await page.WaitForLoadStateAsync(LoadState.DOMContentLoaded, new PageWaitForLoadStateOptions { Timeout = Math.Max(1, (int)(end - DateTime.UtcNow).TotalMilliseconds) });
                    return await read();
                }
                catch { }
                // null tells the caller that no read succeeded before the deadline.
                if (DateTime.UtcNow >= end) return null;
                await Task.Delay(100);
            }
        }

        private static async Task<bool> SubmitAsync(IPage page, string formName, int timeoutMs)
        {
            return await RunAndSettleAsync(page, async () =>
            {
                // Calling the prototype's submit works even when the form has a control named
                // "submit" that hides f.submit; it sends the form without firing its submit event.
                bool found = await page.EvaluateAsync<bool>("n => { const f = document.forms[n]; if (!f) return false; HTMLFormElement.prototype.submit.call(f); return true; }", formName);
                // This message matches neither navigation filter in RunAndSettleAsync, so a
                // missing form is logged there and gives false.
                if (!found) throw new PlaywrightException("Form '" + formName + "' not found.");
            }, "Submit of '" + formName + "'", timeoutMs);
        }

        /// <summary>
        /// Runs an action that may start a navigation of the page. A navigation request seen
        /// within 500 ms is followed until the new document has loaded (up to timeoutMs).
        /// </summary>
        private static async Task<bool> RunAndSettleAsync(IPage page, Func<Task> action, string what, int timeoutMs)
        {
            // Completed by the request handler once a main-frame navigation starts; it is never
            // faulted.
            var navigation = new TaskCompletionSource<bool>();
            EventHandler<IRequest> onRequest = (s, r) =>
            {
                // Requests of child frames are ignored; errors from reading the request are
                // dropped so the event raiser never sees them.
                try { if (r.IsNavigationRequest && r.Frame == page.MainFrame) navigation.TrySetResult(true); }
                catch { }
            };
            // A fresh random tag for each call, so a document tagged by an earlier call cannot be
            // mistaken for the current one.
            string marker = Guid.NewGuid().ToString("N");
            // A new document lacks window.__fhDocument, which is how the poll below tells that the
            // page was replaced; if tagging fails the poll still succeeds after any navigation.
            try { await page.EvaluateAsync("m => { window.__fhDocument = m; }", marker); }
            catch { }
            // The handler is attached only after the tag is set and before the action, so the
            // action's own navigation request is caught.
            page.Request += onRequest;
            try
            {
                try
                {
                    // An action that navigates can destroy the context it runs in; the first catch
                    // treats that as the intended result and goes on to the navigation check.
                    await action();
                }
                catch (PlaywrightException ex) when (ex.Message.Contains("Execution context was destroyed") || ex.Message.Contains("navigat"))
                {
                    // The action itself navigated away; that is what it was for.
                }
                catch (Exception ex)
                {
                    Logger.Log(what + " failed: " + ex.Message.Split('\n')[0]);
                    return false;
                }
                // No main-frame navigation request within 500 ms counts as an action that stays on
                // the page, and success is returned at once.
                if (await Task.WhenAny(navigation.Task, Task.Delay(500)) != navigation.Task)
                    return true;
                // Succeeds only when the tag is gone and the new document is complete.
                bool loaded = await PollAsync(async () => await page.EvaluateAsync<bool>("m => window.__fhDocument !== m && document.readyState === 'complete'", marker), timeoutMs);
                if (!loaded) Logger.Log(what + ": the new page did not load.");
                return loaded;
            }
            finally
            {
                // Detaching in finally keeps handlers from piling up on the page across calls,
                // whatever path the method took.
                page.Request -= onRequest;
            }
        }
    }
}
