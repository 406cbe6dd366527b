using System;
using System.Threading.Tasks;
using Microsoft.Playwright;

namespace SELDARIO
{
    public static class GlobalApi
    {
        /// <summary>
        /// Waits (up to 30 s) until the page's URL no longer contains text (case is ignored), such
        /// as after a device action has redirected back to its list page. False on timeout.
        /// </summary>
        public static async Task<bool> WaitUntilUrlNotContainsAsync(IPage page, string text)
        {
            bool ok = await FH.PollAsync(() => Task.FromResult(page.Url.IndexOf(text, StringComparison.OrdinalIgnoreCase) < 0), 30000);
            if (!ok) Logger.Log("URL still contains '" + text + "': " + page.Url);
            return ok;
        }
    }
}
