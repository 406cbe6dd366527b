/*
 * Saves a remote file to disk in one of two independent ways, and each reports failure by logging
 * through Logger and returning false rather than throwing. DownloadToFileAsync sends a plain GET,
 * optionally with a raw Cookie header, and writes the response body.
 * DownloadToFileWithPlaywrightAsync instead listens for browser download events on every page of
 * the page's context, clicks an element, waits for the first download or a timeout, then saves it
 * and removes its listeners.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Playwright;
using SELDARIO;

public static class Downloader
{
    // HttpClient-based download for direct file URLs
    public static async Task<bool> DownloadToFileAsync(string url, string fileName, string cookieHeader, int timeoutMs = 30000)
    {
        try
        {
            // The handler's own cookie handling is off, so the Cookie header set below is sent.
            var handler = new HttpClientHandler { UseCookies = false };

            // A fresh client and handler are built on each call; disposing the client also
            // disposes the handler passed to it.
            using (var client = new HttpClient(handler))
            {
                // SendAsync buffers the whole body by default, so this limit also covers receiving
                // the content; expiry surfaces as an exception caught below.
                client.Timeout = TimeSpan.FromMilliseconds(timeoutMs);

                using (var req = new HttpRequestMessage(HttpMethod.Get, url))
                {
                    // A null, empty or whitespace cookie string sends no header; otherwise the
                    // value is added unparsed.
                    if (!string.IsNullOrWhiteSpace(cookieHeader))
                        req.Headers.TryAddWithoutValidation("Cookie", cookieHeader);

                    using (var resp = await client.SendAsync(req))
                    {
                        if (!resp.IsSuccessStatusCode)
                        {
                            Logger.Log($"Error downloading file: {(int)resp.StatusCode} - {resp.ReasonPhrase}");
                            return false;
                        }

                        var data = await resp.Content.ReadAsByteArrayAsync();
                        // GetFullPath lets a bare name like "data.csv" resolve to the current
                        // directory instead of an empty directory name; an existing directory is
                        // left as is.
                        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)) ?? ".");
                        File.WriteAllBytes(fileName, data);
                        return true;
                    }
                }
            }
        }
        catch (Exception ex)
        {
            Logger.Log($"Error downloading file: {ex.Message}");
            return false;
        }
    }

    // Playwright-based download for ASP.NET postbacks and other browser-driven downloads
    public static async Task<bool> DownloadToFileWithPlaywrightAsync(IPage page, string clickSelector, string targetFile, int timeoutMs = 30000)
    {
        var context = page.Context;
        // TrySetResult keeps only the first download; any later ones in the same window are
        // ignored.
        var downloadSource = new TaskCompletionSource<IDownload>();

        EventHandler<IDownload> onDownload = (s, d) => downloadSource.TrySetResult(d);
        // Covers a click that opens a new tab or popup which then carries the download.
        EventHandler<IPage> onNewPage = (s, p) => p.Download += onDownload;

        // Track downloads on existing and future pages in this context
        foreach (var p in context.Pages)
            p.Download += onDownload;
        context.Page += onNewPage;

        try
        {
            // Trigger the download via a real UI click (works for ASP.NET postbacks)
            await page.ClickAsync(clickSelector);

            // The timeout is counted from when the click returns, not from the start of the
            // method.
            var finished = await Task.WhenAny(downloadSource.Task, Task.Delay(timeoutMs));
            if (finished != downloadSource.Task)
            {
                Logger.Log($"Error downloading file with Playwright: no download started within {timeoutMs} ms.");
                return false;
            }

            var download = await downloadSource.Task;

            // Waits for the download to end; null or empty means it completed.
            var failure = await download.FailureAsync();
            if (!string.IsNullOrEmpty(failure))
            {
                Logger.Log($"Error downloading file with Playwright: {failure}");
                return false;
            }

            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(targetFile)) ?? ".");
            await download.SaveAsAsync(targetFile);
            return true;
        }
        catch (Exception ex)
        {
            Logger.Log($"Error downloading file with Playwright: {ex.Message}");
            return false;
        }
        finally
        {
            // Pages opened during the call are in context.Pages by now, so their listeners are
            // removed too; the per-page catch keeps one failing page from stopping the rest.
            context.Page -= onNewPage;
            foreach (var p in context.Pages)
            {
                try { p.Download -= onDownload; } catch { }
            }
        }
    }
}
