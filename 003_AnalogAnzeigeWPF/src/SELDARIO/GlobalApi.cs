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
            var end = DateTime.UtcNow.AddSeconds(30);
            while (page.Url.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0)
            {
                if (DateTime.UtcNow >= end)
                {
                    Logger.Log("URL still contains '" + text + "': " + page.Url);
                    return false;
                }
                await Task.Delay(100);
            }
            return true;
        }
    }
}
