/*
 * Starts a Microsoft Edge browser through Playwright, either as a visible window docked beside a
 * WinForms form or headless, and exposes the resulting driver, browser, context and page.
 * StartAsync decides the mode first: a machine-wide named mutex lets only one process at a time
 * run the visible window, and later callers fall back to headless. In visible mode the engine
 * locates the Edge process by its unique profile path, then uses its main window handle for the
 * user32 helpers that hide, move or drop the window from the taskbar. Page events set flags on
 * Globals and write to Logger. DisposeAsync undoes the start, and StartAsync calls it itself on
 * failure.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Management;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Drawing;
using Microsoft.Playwright;

namespace SELDARIO
{
    /// <summary>
    /// Instances come only from StartAsync; the caller must dispose each one to close the browser
    /// and free the visible-mode mutex.
    /// </summary>
    public sealed class PlaywrightEngine : IAsyncDisposable
    {
        /// <summary>
        /// Static, so it is shared by every engine in this process; it holds the named mutex handle
        /// only while some engine owns it.
        /// </summary>
        private static Mutex _debugVisibleMutex;
        /// <summary>
        /// True only for the engine whose StartAsync created the named mutex;
        /// ReleaseDebugVisibleMutex does nothing unless it is set.
        /// </summary>
        private bool _ownsDebugVisibleMutex;

        /// <summary>
        /// Stays -1 in headless mode or when the process lookup finds no match.
        /// </summary>
        public int ChromePid { get; private set; } = -1;
        /// <summary>
        /// Zero in headless mode or when no main window appeared in time; every window helper
        /// returns early on Zero.
        /// </summary>
        public IntPtr BrowserWindowHandle { get; private set; } = IntPtr.Zero;

        public IPlaywright PW { get; private set; }
        public IBrowser Browser { get; private set; }
        public IBrowserContext Context { get; private set; }
        public IPage Page { get; private set; }
        public bool IsVisible { get; private set; }
        /// <summary>
        /// Set only in visible mode; it is both the search key for the Edge process and the folder
        /// DisposeAsync deletes.
        /// </summary>
        public string DebugUserDataDir { get; private set; }

        /// <summary>
        /// The debugVisible argument is only a request; IsVisible records whether visible mode was
        /// actually granted after the mutex check.
        /// </summary>
        public static async Task<PlaywrightEngine> StartAsync(bool debugVisible, Form parentForm = null)
        {
            var engine = new PlaywrightEngine();
            bool effectiveVisible = debugVisible;

            // Ensure only ONE instance has a VISIBLE browser window.
            if (debugVisible)
            {
                try
                {
                    bool createdNew;
                    // The Global\ prefix makes the name visible across sessions, and with
                    // initiallyOwned true the caller gets ownership only when createdNew comes
                    // back true.
                    var mutex = new Mutex(true, @"Global\SELDARIO_Playwright_DebugVisible", out createdNew);
                    engine._ownsDebugVisibleMutex = createdNew;
                    if (!createdNew)
                    {
                        // Another instance already shows a visible browser; run this one hidden.
                        // Its own handle is closed, so the shared field keeps the owner's.
                        mutex.Dispose();
                        effectiveVisible = false;
                    }
                    else
                        _debugVisibleMutex = mutex;
                }
                catch
                {
                    // Any failure to create or open the mutex is handled by running headless, so
                    // startup never fails on this step.
                    effectiveVisible = false;
                    engine._ownsDebugVisibleMutex = false;
                }
            }

            engine.IsVisible = effectiveVisible;

            try
            {
                engine.PW = await Playwright.CreateAsync();

                // Positioning logic: snap to the right edge of the parent WinForms window
                int windowX = 100;
                int windowY = 100;
                int windowWidth = 1200;
                int windowHeight = 900;

                if (effectiveVisible && parentForm != null)
                {
                    // Example: a parent form at Left 50 with Width 600 gives windowX = 50 + 600 -
                    // 15 = 635, so the browser's left edge sits 15 pixels inside the form's right
                    // edge.
                    windowX = parentForm.Left + parentForm.Width - 15; // slight overlap to fuse them
                    windowY = parentForm.Top;
                    windowHeight = parentForm.Height;
                }

                if (effectiveVisible)
                {
                    // ALWAYS use a unique profile directory for visible mode.
                    string instanceId = Guid.NewGuid().ToString("N");
                    // A fresh GUID folder per launch keeps each visible run on a clean profile and
                    // lets FindChromiumPidByUserDataDir pick out this run's process by its command
                    // line.
                    engine.DebugUserDataDir = Path.Combine(Path.GetTempPath(), "pw-profile-" + instanceId);
                    Directory.CreateDirectory(engine.DebugUserDataDir);

                    // Pre-write Preferences file to disable Edge's password manager/leak detection at the Chromium level
                    string defaultDir = Path.Combine(engine.DebugUserDataDir, "Default");
                    Directory.CreateDirectory(defaultDir);
                    string prefsPath = Path.Combine(defaultDir, "Preferences");
                    // The Preferences file is written before launch so Edge reads these settings
                    // on its first start with this profile.
                    File.WriteAllText(prefsPath, @"{
                        ""credentials_enable_service"": false,
                        ""password_leak_detection_enabled"": false,
                        ""profile"": {
                            ""password_manager_enabled"": false,
                            ""password_manager_leak_detection"": false
                        },
                        ""browser"": {
                            ""has_seen_welcome_page"": true,
                            ""welcome_page_on_os_upgrade_enabled"": false
                        },
                        ""distribution"": {
                            ""skip_first_run_ui"": true,
                            ""suppress_first_run_bubble"": true,
                            ""suppress_first_run_default_browser_prompt"": true
                        },
                        ""signin"": {
                            ""allowed"": false,
                            ""allowed_on_next_startup"": false
                        }
                    }");

                    // Example: a parent 500 pixels tall gives safeWindowHeight = max(600, 500) =
                    // 600 and a viewport of 600 - 134 = 466; windowWidth is always 1200 here, so
                    // the width stays 1200.
                    int safeWindowWidth = Math.Max(800, windowWidth);
                    int safeWindowHeight = Math.Max(600, windowHeight);
                    int safeViewportHeight = Math.Max(200, safeWindowHeight - 134);

                    // A persistent context launches the browser and returns the context in one
                    // step, so the browser is not launched separately in this branch.
                    engine.Context = await engine.PW.Chromium.LaunchPersistentContextAsync(
                        engine.DebugUserDataDir,
                        new BrowserTypeLaunchPersistentContextOptions
                        {
                            Channel = "msedge",
                            Headless = false,
                            SlowMo = 150,
                            ChromiumSandbox = true,
                            IgnoreDefaultArgs = new[] { "--enable-automation", "--no-sandbox" },
                            ViewportSize = new ViewportSize { Width = 1200, Height = safeViewportHeight },
                            Args = new[]
                            {
                                "--disable-gpu",
                                "--no-default-browser-check",
                                "--no-first-run",
                                "--disable-first-run-ui",
                                "--disable-sync",
                                "--disable-features=msEdgeSetupFre,msImportOnBoarding,EdgeWelcomePage,EdgeOnboarding,PasswordLeakDetection,PasswordManagerOnboarding,SigninInterceptBubble,IdentityConsistency,DiceWebSigninInterceptionFeature,SyncPromoAfterSigninIntercept,SigninPromo,ForceSignInFlow,IdentityStatusConsistency",
                                "--suppress-message-center-popups",
                                "--disable-password-manager",
                                "--disable-save-password-bubble",
                                "--disable-infobars",
                                "--password-store=basic",
                                "--use-mock-keychain",
                                $"--window-position={windowX},{windowY}",
                                $"--window-size={safeWindowWidth},{safeWindowHeight}",
                                "--app=about:blank"
                            }
                        }
                    );

                    engine.Browser = engine.Context.Browser;
                    // A persistent launch normally opens with a page already, here the about:blank
                    // app window, which is reused; a new page is opened only if none exists.
                    engine.Page = engine.Context.Pages.FirstOrDefault();
                    if (engine.Page == null)
                        engine.Page = await engine.Context.NewPageAsync();

                    // Capture browser process info for manual taskbar/window management
                    engine.ChromePid = FindChromiumPidByUserDataDir(engine.DebugUserDataDir);
                    if (engine.ChromePid > 0)
                    {
                        // Wait briefly for the main window handle to become available
                        engine.BrowserWindowHandle = await WaitForMainWindowHandleAsync(engine.ChromePid, 8000);

                        // Force the browser into a Tool Window so it doesn't spawn a taskbar button
                        engine.HideFromTaskbar();
                    }
                }
                else
                {
                    // Headless mode uses an ordinary launch plus a separate context, so
                    // DisposeAsync closes Browser only in this mode.
                    engine.Browser = await engine.PW.Chromium.LaunchAsync(new BrowserTypeLaunchOptions
                    {
                        Headless = true,
                        Channel = "msedge",
                        Args = new[]
                        {
                    "--disable-gpu",
                    "--no-default-browser-check",
                    "--no-first-run",
                    "--disable-extensions",
                    "--disable-background-networking",
                    "--disable-background-timer-throttling",
                    "--disable-backgrounding-occluded-windows",
                    "--disable-renderer-backgrounding",
                    "--disable-sync",
                    "--metrics-recording-only",
                    "--mute-audio",
                    "--password-store=basic",
                    "--use-mock-keychain",
                    "--hide-scrollbars",
                    "--disable-features=PasswordLeakDetection,PasswordManagerOnboarding",
                    "--disable-password-manager",
                    "--disable-save-password-bubble",
                    "--disable-infobars",
                    "--password-store=basic",
                    "--use-mock-keychain"
                }
                    });

                    engine.Context = await engine.Browser.NewContextAsync(new BrowserNewContextOptions
                    {
                        // New Context natively provides an isolated cookie jar
                    });

                    engine.Page = await engine.Context.NewPageAsync();
                }

                // Configure Virtual Authenticator for Web Auth Testing
                try
                {
                    // The CDP session is tied to this page. A virtual CTAP2 authenticator that
                    // always reports user presence and verification lets WebAuthn requests
                    // complete with no real device; any failure is only logged and startup
                    // continues.
                    var cdp = await engine.Context.NewCDPSessionAsync(engine.Page);
                    await cdp.SendAsync("WebAuthn.enable", new Dictionary<string, object>
                    {
                        ["enableUI"] = false
                    });
                    await cdp.SendAsync("WebAuthn.addVirtualAuthenticator", new Dictionary<string, object>
                    {
                        ["options"] = new Dictionary<string, object>
                        {
                            ["protocol"] = "ctap2",
                            ["transport"] = "internal",
                            ["hasResidentKey"] = false,
                            ["hasUserVerification"] = true,
                            ["isUserVerified"] = true,
                            ["automaticPresenceSimulation"] = true
                        }
                    });
                }
                catch (Exception ex)
                {
                    Logger.Log("WebAuthn virtual authenticator setup failed: " + ex.Message);
                }

                // Handle native JS alert/confirm/prompt boxes automatically so they do not hang the engine
                engine.Page.Dialog += async (_, dialog) =>
                {
                    Logger.Log($"JS Dialog: {dialog.Type} - {dialog.Message}");
                    Globals.JSAlert = true;
                    await dialog.AcceptAsync();
                };

                engine.Page.Console += (_, msg) =>
                {
                    // Only warnings and errors get past this line; among those, only failed loads
                    // mentioning 401 set a flag, and every other message is dropped.
                    if (msg.Type != "warning" && msg.Type != "error") return;

                    // Filter out verbose/redundant browser resource fetch errors
                    if (msg.Text.Contains("Failed to load resource") && msg.Text.Contains("404")) return;
                    if (msg.Text.Contains("Failed to load resource") && msg.Text.Contains("401"))
                    {
                        Globals.Alert401 = true;
                    }
                };

                // Monitor 404s
                engine.Page.Response += (_, resp) =>
                {
                    // Globals.Alert404 is set for every 404 whatever the resource type; only
                    // document 404s and favicon 404s are logged.
                    if (resp.Status == 404)
                    {
                        string type = resp.Request.ResourceType;
                        Globals.Alert404 = true;

                        if (type == "document")
                        {
                            // Log critical navigation failures
                            Logger.Log("CRITICAL: Document 404 -> " + resp.Url);
                        }
                        else
                        {
                            if (resp.Url.IndexOf("favicon", StringComparison.OrdinalIgnoreCase) >= 0)
                                Logger.Log("Info: 404 resource (" + type + ") -> " + resp.Url);
                        }
                    }
                };

                // Monitor JS exceptions
                engine.Page.PageError += (_, err) => Logger.Log("PageError: " + err);

                return engine;
            }
            catch (PlaywrightException pex)
            {
                // PlaywrightException gets its own log header; both catch blocks clean up the same
                // way and rethrow the original exception.
                Logger.Log("Playwright initialization failed:");
                Logger.Log(pex.ToString());
                // Dispose before rethrowing: it closes what was started (driver, browser, context)
                // and releases the mutex, so a failed start does not keep other instances out of
                // visible mode.
                await engine.DisposeAsync();
                throw;
            }
            catch (Exception ex)
            {
                Logger.Log("Unexpected error during Playwright start:");
                Logger.Log(ex.ToString());
                await engine.DisposeAsync();
                throw;
            }
        }

        // Window control helpers (Debug/Visible browser only)
        public void HideBrowserWindow()
        {
            // The window helpers act only on a visible browser with a known handle; otherwise they
            // silently do nothing.
            if (!IsVisible) return;
            if (BrowserWindowHandle == IntPtr.Zero) return;
            WinApi.ShowWindow(BrowserWindowHandle, WinApi.SW_HIDE);
        }
        public void ShowBrowserWindow()
        {
            if (!IsVisible) return;
            if (BrowserWindowHandle == IntPtr.Zero) return;
            WinApi.ShowWindow(BrowserWindowHandle, WinApi.SW_SHOW);
            // SW_SHOW makes a hidden window visible, then SW_RESTORE brings it back from a
            // minimized or maximized state.
            WinApi.ShowWindow(BrowserWindowHandle, WinApi.SW_RESTORE);
        }
        public void MinimizeBrowserWindow()
        {
            if (!IsVisible) return;
            if (BrowserWindowHandle == IntPtr.Zero) return;
            WinApi.ShowWindow(BrowserWindowHandle, WinApi.SW_MINIMIZE);
        }
        public void RestoreBrowserWindow()
        {
            if (!IsVisible) return;
            if (BrowserWindowHandle == IntPtr.Zero) return;
            WinApi.ShowWindow(BrowserWindowHandle, WinApi.SW_RESTORE);
        }
        /// <summary>
        /// Example: a parent whose bounds end at Right 800 with default arguments puts the browser
        /// at x = 802, level with the parent's top and as tall as the parent, 1200 pixels wide.
        /// </summary>
        public void MoveBrowserNextTo(Form parent, int offsetPx = 2, int widthPx = 1200)
        {
            if (parent == null) return;
            if (!IsVisible) return;
            if (BrowserWindowHandle == IntPtr.Zero) return;
            // Without a created handle the form's Bounds may not match its real screen position
            // yet.
            if (!parent.IsHandleCreated) return;
            Rectangle pb = parent.Bounds;
            int x = pb.Right + offsetPx;
            int y = pb.Top;
            int height = pb.Height;
            WinApi.MoveWindow(BrowserWindowHandle, x, y, widthPx, height, true);
        }

        /// <summary>
        /// This returns true at once if a handle is already known; otherwise each pass may look up
        /// the PID again, waits up to 400 ms for a window and then 100 ms more, until timeoutMs
        /// runs out.
        /// </summary>
        private async Task<bool> TryRefreshWindowHandleAsync(int timeoutMs)
        {
            if (!IsVisible) return false;
            var end = DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (DateTime.UtcNow < end)
            {
                if (BrowserWindowHandle != IntPtr.Zero)
                    return true;

                // Playwright may relaunch/replace browser process after Close() <-> reopen.
                if (ChromePid <= 0 && !string.IsNullOrWhiteSpace(DebugUserDataDir))
                {
                    // The lookup runs only while no PID is known, so a PID found earlier is never
                    // refreshed here.
                    ChromePid = FindChromiumPidByUserDataDir(DebugUserDataDir);
                }

                if (ChromePid > 0)
                {
                    IntPtr h = await WaitForMainWindowHandleAsync(ChromePid, 400);
                    if (h != IntPtr.Zero)
                    {
                        BrowserWindowHandle = h;
                        return true;
                    }
                }

                await Task.Delay(100);
            }
            return false;
        }

        /// <summary>
        /// This queries WMI for every msedge.exe process and returns the first PID whose command
        /// line contains the profile path, ignoring case; it returns -1 when none matches.
        /// </summary>
        private static int FindChromiumPidByUserDataDir(string userDataDir)
        {
            string query = "SELECT ProcessId, CommandLine, Name FROM Win32_Process WHERE Name='msedge.exe'";
            using (var searcher = new ManagementObjectSearcher(query))
            {
                foreach (ManagementObject mo in searcher.Get())
                {
                    // CommandLine can come back null, for example for processes whose details
                    // cannot be read, and it is treated as empty so that process simply does not
                    // match.
                    var cmd = mo["CommandLine"] as string ?? string.Empty;
                    if (cmd.IndexOf(userDataDir, StringComparison.OrdinalIgnoreCase) >= 0)
                        return Convert.ToInt32(mo["ProcessId"]);
                }
            }
            return -1;
        }

        public void HideFromTaskbar()
        {
            if (BrowserWindowHandle == IntPtr.Zero) return;
            int exStyle = WinApi.GetWindowLong(BrowserWindowHandle, WinApi.GWL_EXSTYLE);
            // Adding WS_EX_TOOLWINDOW and removing WS_EX_APPWINDOW is the style combination that
            // keeps a top-level window off the taskbar; all other style bits stay unchanged.
            exStyle = (exStyle | WinApi.WS_EX_TOOLWINDOW) & ~WinApi.WS_EX_APPWINDOW;
            WinApi.SetWindowLong(BrowserWindowHandle, WinApi.GWL_EXSTYLE, exStyle);
        }

        /// <summary>
        /// This polls every 100 ms and returns Zero at the deadline; a process that has not started
        /// or has already exited makes GetProcessById throw, which is caught so the loop just tries
        /// again.
        /// </summary>
        private static async Task<IntPtr> WaitForMainWindowHandleAsync(int pid, int timeoutMs = 5000)
        {
            var end = DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (DateTime.UtcNow < end)
            {
                try
                {
                    var p = Process.GetProcessById(pid);
                    // Refresh discards cached process information so MainWindowHandle is read
                    // afresh.
                    p.Refresh();
                    if (p.MainWindowHandle != IntPtr.Zero)
                        return p.MainWindowHandle;
                }
                catch { }
                await Task.Delay(100);
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// Only the owning engine releases the mutex. Clearing both fields makes repeated calls do
        /// nothing, and exceptions are swallowed so disposal still completes.
        /// </summary>
        private void ReleaseDebugVisibleMutex()
        {
            try
            {
                if (_ownsDebugVisibleMutex && _debugVisibleMutex != null)
                {
                    _debugVisibleMutex.ReleaseMutex();
                    _debugVisibleMutex.Dispose();
                    _debugVisibleMutex = null;
                    _ownsDebugVisibleMutex = false;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// The steps run in order: context, then browser (hidden mode only), then the Playwright
        /// driver, then the visible mode's profile directory, then the mutex. Each step swallows
        /// its own failure so the later steps still run and the mutex is always released.
        /// </summary>
        public async ValueTask DisposeAsync()
        {
            try
            {
                if (Context != null) await Context.CloseAsync();
            }
            catch { }

            try
            {
                // In visible mode there is no separately launched browser; closing the persistent
                // context above ends that launch.
                if (!IsVisible && Browser != null) await Browser.CloseAsync();
            }
            catch { }

            try
            {
                PW?.Dispose();
            }
            catch { }

            try
            {
                // The recursive delete removes the whole temporary profile, and a failure, for
                // example while files are still in use, is ignored.
                if (DebugUserDataDir != null) Directory.Delete(DebugUserDataDir, true);
            }
            catch { }

            ReleaseDebugVisibleMutex();
        }

        internal static class WinApi
        {
            /// <summary>
            /// These are the standard user32 ShowWindow command values used by the window helpers.
            /// </summary>
            public const int SW_HIDE = 0;
            public const int SW_SHOW = 5;
            public const int SW_MINIMIZE = 6;
            public const int SW_RESTORE = 9;

            /// <summary>
            /// GWL_EXSTYLE selects the extended window style for GetWindowLong and SetWindowLong;
            /// the two flags are the extended-style bits that HideFromTaskbar changes.
            /// </summary>
            public const int GWL_EXSTYLE = -20;
            public const int WS_EX_TOOLWINDOW = 0x00000080;
            public const int WS_EX_APPWINDOW = 0x00040000;

            [DllImport("user32.dll")]
            public static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

            [DllImport("user32.dll", SetLastError = true)]
            public static extern bool MoveWindow(IntPtr hWnd, int X, int Y, int nWidth, int nHeight, bool bRepaint);

            [DllImport("user32.dll")]
            public static extern int GetWindowLong(IntPtr hWnd, int nIndex);

            [DllImport("user32.dll")]
            public static extern int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);
        }

        /// <summary>
        /// Does nothing if either value is empty. For example, "a" and "b" give "a:b", which
        /// encodes to "YTpi". The credentials go only to the origin (scheme, host and port) of the
        /// page shown when this is called, the device that asked for them.
        /// </summary>
        public async Task ApplyBasicAuthAsync(string username, string password)
        {
            if (string.IsNullOrEmpty(username) || string.IsNullOrEmpty(password)) return;
            string encoded = Convert.ToBase64String(Encoding.UTF8.GetBytes(username + ":" + password));
            string origin = new Uri(Page.Url).GetLeftPart(UriPartial.Authority);
            // Removing any earlier catch-all route first keeps repeated calls from stacking
            // handlers; a failure here is ignored.
            try { await Page.UnrouteAsync("**/*"); } catch { }
            await Page.RouteAsync("**/*", async route =>
            {
                // Request headers are copied and only Authorization is overwritten, for every
                // request to that origin.
                var headers = new Dictionary<string, string>(route.Request.Headers);
                if (new Uri(route.Request.Url).GetLeftPart(UriPartial.Authority) == origin)
                    headers["Authorization"] = "Basic " + encoded;
                // Requests to other origins also pass through this handler but go on with their
                // headers unchanged.
                await route.ContinueAsync(new RouteContinueOptions { Headers = headers });
            });
        }
    }
}
