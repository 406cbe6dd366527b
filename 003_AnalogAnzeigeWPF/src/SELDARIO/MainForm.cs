/*
 * Runs one browser-automated job per launch, taking its instructions from a single command-line
 * argument of ';'-separated fields: process number, login method, command name, host or '#' alias,
 * then command-specific values. MainForm_Load parses these fields and starts the Playwright engine
 * while a port check on the host runs alongside it. It then logs on through Logon.DoLogon and
 * passes the shared page to the helper class that matches the command. Each outcome goes to
 * Globals.WriteResult, and the application exits a few seconds later. With no argument the form
 * stays open with manual controls, and the resize, move and close overrides keep the browser
 * window placed beside the form and shut the engine down.
 */
using Microsoft.Playwright;
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace SELDARIO
{
    public partial class MainForm : Form
    {
        /// <summary>
        /// Null until PlaywrightEngine.StartAsync completes and again after disposal in
        /// OnFormClosing, so every method that uses it checks for null first.
        /// </summary>
        private PlaywrightEngine _engine;
        /// <summary>
        /// Always taken from _engine.Page and re-read after each DoLogon call, so commands run on
        /// the page the logon ended on.
        /// </summary>
        private IPage _page;
        /// <summary>
        /// Starts true so the first switch to the Normal state in OnResize snaps the form into
        /// place and shows the browser.
        /// </summary>
        private bool _wasMinimized = true;
        private Button LogonBT;
        private TextBox LogTB;
        private TextBox IPTB;
        private TextBox StartPortTB;

        /// <summary>
        /// All real work happens in MainForm_Load once the form has loaded; the constructor only
        /// builds the controls and attaches that handler.
        /// </summary>
        public MainForm()
        {
            InitializeComponent();
            Load += MainForm_Load;
        }

/// <summary>
/// An async void handler, so its awaits hand control back to the message loop and the form keeps
/// painting. Every automated path writes a result and ends in Application.Exit. The no-argument
/// path and the '#' debug path return and leave the form open.
/// </summary>
private async void MainForm_Load(object sender, EventArgs e)
{           
    Globals.KeepLogs = Globals.GetKeepLogs();
    Globals.UseOnlyCanonPorts = Globals.GetUseOnlyCanonPorts();
    Globals.Logging = Globals.GetLogging();

    // Must come before the first Logger.Log call so that log lines reach LogTB.
    Logger.Init(LogTB);

    // A form that starts minimized is not positioned here. OnResize snaps it and shows the browser
    // when it is restored.
    if (WindowState == FormWindowState.Minimized)
    {
        _wasMinimized = true;
    }
    else
    {
        // At this point _engine is still null, so ShowAndMoveBrowser returns at once and only the
        // snap takes effect. The browser is placed later, once the engine has started.
        SnapToBottomLeft();
        ShowAndMoveBrowser();
    }

    GlobalExceptionHandlers.Register();

    // Element 0 is the program path, so the command string is element 1. Any further command-line
    // elements are ignored.
    string[] callArgs = Environment.GetCommandLineArgs();

    // --- NO ARGS: just start Playwright and do nothing ---
    if (callArgs.Length <= 1)
    {
        // Manual mode: these controls supply the host and port that LogonBT_Click reads.
        LogonBT.Visible = true;
        IPTB.Visible = true;
        StartPortTB.Visible = true;

        // Manual mode always asks for a visible browser, unlike the automated path, which checks
        // the desktop session first.
        var pwTask2 = PlaywrightEngine.StartAsync(true, this);

        try
        {
            // A failed start is swallowed here and _engine stays null, so a later click on LogonBT
            // only logs that Playwright is not ready.
            _engine = await pwTask2;

            // The browser is moved only when the form is in the Normal state. A minimized form
            // places it later through OnResize.
            if (WindowState == FormWindowState.Normal)
            {
                try { _engine.MoveBrowserNextTo(this, -15, 1200); }
                catch (Exception) { }
            }

            _page = _engine.Page;

        }
        catch
        {
            // ignore
        }

        // IMPORTANT: do NOT fall through to the logon logic
        return;
    }

    // --- Get Command ---

    string command = callArgs[1];
    string hideCommand;

    // A PKCS12 command carries its password in the last field, so the logged copy replaces
    // everything after the last ';' with asterisks. For example,
    // "01;0;InstallPKCS12Certificate;h;c.pfx;pw" is logged as
    // "01;0;InstallPKCS12Certificate;h;c.pfx;********", whatever the file's extension. The
    // unmasked command is never logged.
    if (command.IndexOf(".pfx", StringComparison.OrdinalIgnoreCase) >= 0 || command.IndexOf(";InstallPKCS12Certificate;", StringComparison.OrdinalIgnoreCase) >= 0)
    {
        int idx = command.LastIndexOf(";");
        hideCommand = idx >= 0 ? command.Substring(0, idx + 1) + "********" : "********";
    }
    else
    {
        hideCommand = command;
    }

    // --- Handle Debug Command ---

    string[] args = command.Split(';');

    // This is the index of the last field. For example, "01;0;GetActiveCertificates;h" splits into
    // 4 fields, so ArgAmount is 3. The checks below (ArgAmount >= 4, >= 5 and so on) read optional
    // fields 4 to 6.
    int ArgAmount = args.Length - 1;

    // A first field that starts with '#' shows the manual controls and stops. No engine is started
    // and no result is written.
    if (args.Length !=0 && args[0].StartsWith("#", StringComparison.Ordinal))
    {
        LogonBT.Visible = true;
        IPTB.Visible = true;

        return;
    }

    // Field 0 is stored globally and used in the window title.
    Globals.ProcessNumber = args[0];
    // The process number prefixes the title, so "01" gives "01SELDARIO".
    this.Text = Globals.ProcessNumber + "SELDARIO";

    int requestedLoginMethod;
    // Field 1 is the login method. A missing field or a non-numeric value gives 0, so "01;x;..."
    // requests method 0.
    Globals.RequestedLoginMethod = args.Length > 1 && int.TryParse(args[1], out requestedLoginMethod) ? requestedLoginMethod : 0;

    // The masked copy of the command is logged, so a PKCS12 password never appears in LogTB.
    Logger.Log("Called by shell:");
    Logger.Log("  " + hideCommand);

    // Fewer than four fields ends the run after one second without a Globals.WriteResult call, so
    // no result is recorded for this run.
    if (ArgAmount < 3)   // mindestens: args[0], args[1], args[2], args[3]
    {
        Logger.Log("Error. Missing arguments.");
        await Task.Delay(1000);
        System.Windows.Forms.Application.Exit();
        return;
    }

    // Field 2 picks the branch below and is also the key passed to every Globals.WriteResult call.
    string SetCommand = args[2];

    string host = "";

    // A field containing '#' is matched against a fixed set of alias names. An alias not in that
    // set leaves host as the empty string, which is then used for the port check and the logon.
    if (args[3].Contains("#"))
    {
        if (args[3] == "#Lex1#") host = "172.19.108.81";
        if (args[3] == "#Lex2#") host = "172.19.109.117";
        if (args[3] == "#iF#") host = "172.19.108.101";
        if (args[3] == "#ADV#") host = "192.168.0.204";
        if (args[3] == "#1333#") host = "172.19.108.73";
        if (args[3] == "#1440#") host = "172.19.109.137";
        if (args[3] == "#LBP712#") host = "172.19.108.149";
    }
    else
    {
        host = args[3];
    }

    // Stored globally so code that reads Globals.IP uses the same host as the port check and the
    // logon.
    Globals.IP = host;


    // --- Start Playwright ---

    bool ShowBrowser = IsInteractiveDesktopSession();

    // Only process "01" may show the browser once any process named SELDARIO is running. Other numbers
    // run headless so several windows do not pile up.
    if (ShowBrowser)
    {
        if (Globals.ProcessNumber != "01")
        {
            if(System.Diagnostics.Process.GetProcessesByName("SELDARIO").Length != 0)
            {
                ShowBrowser = false;
            }
        }
    }

    // The start is not awaited here, so the browser launches while the port check runs. If the
    // host is offline, the run exits without awaiting this task.
    var pwTask = PlaywrightEngine.StartAsync(ShowBrowser, this);

    // --- PortCheck ---

    string portCheckResult = await PortCheck.CheckPortsAndReturnOkOrMinus1Async(host);

    // "-1" means the port check found the host unreachable. This is reported as offline before any
    // logon is tried.
    if (portCheckResult == "-1")
    {
        Globals.WriteResult(SetCommand, "Error. Offline.");


        await Task.Delay(3000);
        System.Windows.Forms.Application.Exit();

        return;
    }

    try
    {
        // An exception thrown while Playwright starts surfaces at this await and is handled below
        // as a SELDARIO error.
        _engine = await pwTask;

        if (WindowState == FormWindowState.Normal)
        {
            try { _engine.MoveBrowserNextTo(this, -15, 1200); }
            catch (Exception) { }
        }

        _page = _engine.Page;
    }
    catch (Exception ex)
    {
        Logger.Log("Error. Playwright start failed:");
        Logger.Log(ex.ToString());
        Globals.WriteResult(SetCommand, "Error in SELDARIO.");
        System.Windows.Forms.Application.Exit();
        return;
    }


    // --- Start Logon EXECUTION ---

    string result = "";

    try 
    {
        // On success DoLogon returns the device type. On failure it returns one of the codes "-1",
        // "-2" or "-3", which the check below tells apart.
        result = await Logon.DoLogon(_page, host, SetCommand, _engine);

        _page = _engine.Page; // keep page matching creds (DoLogon may flip it)
    }
    catch (Exception ex)
    {
        Logger.Log("Error in Login: " + ex.Message);
        // An exception during logon is treated the same as a login failure and reported as "Error.
        // Login failure.".
        result = "-3";
    }

    // --- End Logon EXECUTION ---

    if (result != "-1" && result != "-2" && result != "-3")
    {
        // From here on, any result other than the three failure codes is taken to be the device
        // type.
        Logger.Log("Login successful.");
        Logger.Log("DeviceType: " + result);

        await Task.Delay(500);

        // --- Season Command ---

        if (SetCommand == "Debug")
        {
        }
        else if (SetCommand == "GetActiveCertificates")
        {
            try
            {
                    // The helper signals failure with the string "Error". Any other text is
                    // reported as the certificate list, prefixed with "Success,".
                    result = await _GetActiveCertificates.GetActiveCertificates(_page);
            }
            catch (Exception ex)
            {
                Logger.Log("Error in GetActiveCertificates: " + ex.Message);
                result = "Error";
            }

            if (result != "Error")
                Globals.WriteResult(SetCommand, "Success," + result);
            else
                Globals.WriteResult(SetCommand, "Error reading active certificates.");

        }
        else if (SetCommand == "RequestCSR")
        {
            // Field 4 is the certificate file and field 5 is a parameter. Without field 5 the
            // helper is never called and the command fails.
            bool bResult = false;

            string CertFile = "";

            string Parameter = "";

            if (ArgAmount >= 4)
            {
                CertFile = args[4];
            }

            if (ArgAmount >= 5)
            {
                Parameter = args[5];

                try
                {
                        bResult = await _RequestCSR.RequestCSR(_page, CertFile, Parameter);
                }
                catch (Exception ex)
                {
                    Logger.Log("Error in RequestCSR: " + ex.Message);
                    bResult = false;
                }

            }
            else
            {
                Logger.Log("Missing CSR parameter.");
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully requested CSR.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error. Failed to request CSR.");
            }
        }
        else if (SetCommand == "InstallCertificateFromCSR")
        {
            // A missing field 4 still calls the helper, with an empty file name.
            bool bResult = false;

            string CertFile = "";

            if (ArgAmount >= 4)
            {
                CertFile = args[4];
            }

            try
            {
                    bResult = await _InstallCertificateFromCSR.InstallCertificateFromCSR(_page, CertFile);
            }
            catch (Exception ex)
            {
                Logger.Log("Error in InstallCertificateFromCSR: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully installed certificate from CSR.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error installing certificate from CSR.");
            }
        }
        else if (SetCommand == "ActivateSSLCertificate")
        {
            bool bResult = false;

            string CertName = "";
            string CN = "";

            if (ArgAmount >= 4)
            {
                CN = args[4];
            }

            // The certificate name is built from the CN in field 4 by Globals.CreateCertName. The
            // "Existing" commands below take field 4 as the name itself.
            CertName = Globals.CreateCertName(CN);

            try
            {
                    bResult = await _ActivateCertificate_PW.ActivateSSLCertificate(_page, CertName);
            }
            catch (Exception ex)
            {
                Logger.Log("Error in ActivateCertificateFromCSR: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully activated SSL certficate.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error activating SSL certificate.");
            }
        }
        else if (SetCommand == "Activate8021XCertificate")
        {
            // Fields 4 to 6 are the CN, the login and the RADIUS value. Any missing field stays an
            // empty string and is passed on as such.
            bool bResult = false;

            string CN = "";
            string CertName = "";
            string CertLogin = "";
            string CertRadius = "";

            if (ArgAmount >= 4)
            {
                CN = args[4];
            }

            CertName = Globals.CreateCertName(CN);

            if (ArgAmount >= 5)
            {
                CertLogin = args[5];
            }

            if (ArgAmount >= 6)
            {
                CertRadius = args[6];
            }

            try
            {
                    bResult = await _ActivateCertificate_PW.Activate8021XCertificate(_page, CertName, CertLogin, CertRadius); 
            }
            catch (Exception ex)
            {
                Logger.Log("Error in ActivateCertificate: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully activated 802.1X certficate.");
            }
            else
            {
                // The error text comes from Globals.LastMessage, which the 802.1X helpers read
                // from the shared Globals.
                Globals.WriteResult(SetCommand, "Error: " + Globals.LastMessage);
            }
        }
        else if (SetCommand == "ActivateExistingSSLCertificate")
        {
            bool bResult = false;

            string CertName = "";

            if (ArgAmount >= 4)
            {
                // Field 4 is used directly as the certificate name, without CreateCertName.
                CertName = args[4];
            }

            try
            {
                    bResult = await _ActivateCertificate_PW.ActivateSSLCertificate(_page, CertName); 
            }
            catch (Exception ex)
            {
                Logger.Log("Error in ActivateCertificate: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully activated existing SSL certficate.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error activating existing SSL certificate.");
            }
        }
        else if (SetCommand == "ActivateExisting8021XCertificate")
        {
            bool bResult = false;

            string CertName = "";
            string CertLogin = "";
            string CertRadius = "";

            if (ArgAmount >= 4)
            {
                CertName = args[4];
            }

            if (ArgAmount >= 5)
            {
                CertLogin = args[5];
            }

            if (ArgAmount >= 6)
            {
                CertRadius = args[6];
            }

            try
            {
                    bResult = await _ActivateCertificate_PW.Activate8021XCertificate(_page, CertName, CertLogin, CertRadius);
            }
            catch (Exception ex)
            {
                Logger.Log("Error in Activate8021XCertificate: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully activated existing 802.1X certficate.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error: " + Globals.LastMessage);
            }
        }
        else if (SetCommand == "ActivateSSLAnd8021XCertificate")
        {
            bool bResult = false;

            string CN = "";
            string CertName = "";
            string CertLogin = "";
            string CertRadius = "";

            if (ArgAmount >= 4)
            {
                CN = args[4];
            }

            CertName = Globals.CreateCertName(CN);

            if (ArgAmount >= 5)
            {
                CertLogin = args[5];
            }

            if (ArgAmount >= 6)
            {
                CertRadius = args[6];
            }

            try
            {
                    bResult = await _ActivateCertificate_PW.ActivateSSLAnd8021XCertificate(_page, CertName, CertLogin, CertRadius); 
            }
            catch (Exception ex)
            {
                Logger.Log("Error in ActivateSSLAnd8021XCertificate: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully activated SSL and 802.1X certficate.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error: " + Globals.LastMessage);
            }
        }
        else if (SetCommand == "EnableTLS")
        {
            bool bResult = false;

            try
            {
                    // "1" turns TLS on; the DisableTLS branch passes "0" to the same method.
                    bResult = await _ActivateCertificate_PW.ControlTLS(_page, "1", true); 
            }
            catch (Exception ex)
            {
                Logger.Log("Error in EnableTLS: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully enabled TLS.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error enabling TLS.");
            }
        }
        else if (SetCommand == "DisableTLS")
        {
            bool bResult = false;

            try
            {
                    bResult = await _ActivateCertificate_PW.ControlTLS(_page, "0", true);
            }
            catch (Exception ex)
            {
                Logger.Log("Error in DisableTLS: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully disabled TLS.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error disabling TLS.");
            }
        }
        else if (SetCommand == "RemoveUnusedCertificates")
        {
            bool bResult = false;

            try
            {
                    // Takes no arguments from the command line. It works only on the page the
                    // logon left open.
                    bResult = await _RemoveUnusedCertificates.RemoveUnusedCertificates(_page);
            }
            catch (Exception ex)
            {
                Logger.Log("Error in RemoveUnusedCertificates: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully removed unused certificates.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error removing unused certificates.");
            }
        }
        else if (SetCommand == "InstallCACertificate")
        {
            bool bResult = false;

            string CertFile = "";

            if (ArgAmount >= 4)
            {
                CertFile = args[4];
            }

            try
            {
                // Field 4 is the CA certificate file. If it is missing, an empty name is passed.
                bResult = await _InstallCertificate.InstallCACertificate(_page, CertFile); 
            }
            catch (Exception ex)
            {
                Logger.Log("Error in InstallCACertificate: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully installed CA certificate.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error installing CA certificate.");
            }
        }
        else if (SetCommand == "InstallPKCS12Certificate")
        {
            bool bResult = false;

            string CertFile = "";
            string CertPass = "";

            if (ArgAmount >= 4)
            {
                CertFile = args[4];
            }

            if (ArgAmount >= 5)
            {
                // Field 5 is the password. When it is the last field it is the part masked in the
                // logged command.
                CertPass = args[5];
            }

            try
            {
                    bResult = await _InstallCertificate.InstallPKCS12Certificate(_page, CertFile, CertPass);
            }
            catch (Exception ex)
            {
                Logger.Log("Error in InstallPKCS12Certificate: " + ex.Message);
                bResult = false;
            }

            if (bResult)
            {
                Globals.WriteResult(SetCommand, "Successfully installed PKCS12 certificate.");
            }
            else
            {
                Globals.WriteResult(SetCommand, "Error installing PKCS12 certificate.");
            }
        }
        else
        {
            // Unrecognised names still get a result line, so the caller always receives an answer
            // after a successful login.
            Logger.Log("Unknown command: " + SetCommand);

            Globals.WriteResult(SetCommand, "Error. Unknown command.");
        }
    }
    else
    {
        // The failure codes map to the result text as follows: "-3" is a login failure (including
        // exceptions in DoLogon), "-2" is an LM login failure, and "-1" or any other code is
        // reported as offline.
        Logger.Log("Login result: " + result);

        if (result == "-3")
            Globals.WriteResult(SetCommand, "Error. Login failure.");
        else if (result == "-2")
            Globals.WriteResult(SetCommand, "Error. LM login failure.");
        else
            Globals.WriteResult(SetCommand, "Error. Offline.");

    }

    // Every automated path that reaches the end waits three seconds, so the log stays visible,
    // then closes the application. Closing runs OnFormClosing, which disposes the engine.
    await Task.Delay(3000);
    System.Windows.Forms.Application.Exit();
}
        /// <summary>
        /// Clears cookies in the browser context and local and session storage on the current page,
        /// so that a manual logon does not reuse an earlier session. It does nothing until the
        /// engine, its context and the page all exist. Each step ignores its own failure, so a
        /// failed cookie clear does not stop the storage clear.
        /// </summary>
        private async Task ResetPlaywrightSessionAsync()
        {
            if (_engine == null || _engine.Context == null || _page == null)
                return;

            // Cookies löschen
            try
            {
                await _engine.Context.ClearCookiesAsync();
            }
            catch
            {
                // ignore
            }

            // storage löschen
            try
            {
                // The script runs in the page, so it clears storage only for the origin the page
                // is showing at that moment.
                await _page.EvaluateAsync(@"() => {
                    try { localStorage.clear(); } catch(e) {}
                    try { sessionStorage.clear(); } catch(e) {}
                }");
            }
            catch
            {
                // ignore
            }
        }

        /// <summary>
        /// Minimizing hides the browser and sets _wasMinimized. Restoring from minimized snaps the
        /// form and shows the browser. Any other resize in the Normal state only moves the browser.
        /// A maximized form leaves the browser where it is.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);

            if (WindowState == FormWindowState.Minimized)
            {
                _engine?.HideBrowserWindow();
                _wasMinimized = true;
                return;
            }

            if (WindowState == FormWindowState.Normal)
            {
                if (_wasMinimized)
                {
                    _wasMinimized = false;

                    if (this.IsHandleCreated)
                    {
                        // BeginInvoke needs a window handle and queues the snap until the current
                        // resize has been handled, so the position is not overwritten during the
                        // state change.
                        this.BeginInvoke(new Action(() =>
                        {
                            SnapToBottomLeft();
                            ShowAndMoveBrowser();
                        }));
                    }
                    else
                    {
                        // If the handle doesn't exist yet, snap once it is created.
                        this.HandleCreated += OnHandleCreatedSnap;
                    }
                }
                else
                {
                    ShowAndMoveBrowser();
                }
            }
        }

        /// <summary>
        /// Detaches itself first, so a handle that is created again later does not trigger a second
        /// snap.
        /// </summary>
        private void OnHandleCreatedSnap(object sender, EventArgs e)
        {
            this.HandleCreated -= OnHandleCreatedSnap;

            this.BeginInvoke(new Action(() =>
            {
                SnapToBottomLeft();
                ShowAndMoveBrowser();
            }));
        }

        private void SnapToBottomLeft()
        {
            // Screen.FromControl picks the monitor that holds most of the form, so the snap stays
            // on that monitor.
            var screen = Screen.FromControl(this);              // multi-monitor safe
            int x = screen.WorkingArea.Left + 50;
            // The top is set so the form's bottom edge sits on the bottom of the working area,
            // above the taskbar. For a 640-pixel-high form and a working-area bottom of 1040, y is
            // 400.
            int y = screen.WorkingArea.Bottom - this.Height;    // snap to bottom edge
            this.Location = new System.Drawing.Point(x, y);
        }

        /// <summary>
        /// Does nothing until the engine exists. Any failure to show or move the browser window is
        /// ignored.
        /// </summary>
        private void ShowAndMoveBrowser()
        {
            if (_engine == null)
                return;

            try
            {
                _engine.ShowBrowserWindow();
                _engine.MoveBrowserNextTo(this, -15, 1200);
            }
            catch
            {
                // ignore
            }
        }

        protected override async void OnFormClosing(FormClosingEventArgs e)
        {
            base.OnFormClosing(e);

            if (_engine != null)
            {
                // The form stays until the engine is disposed and is then closed again, so the
                // dispose runs to its end (the visible mode's profile directory is deleted last).
                e.Cancel = true;
                try
                {
                    await _engine.DisposeAsync();
                }
                catch
                {
                    // ignore
                }
                // With _engine null, the Close call below no longer cancels, so the form really
                // closes. Clearing _page as well makes the other handlers skip the engine.
                _engine = null;
                _page = null;
                Close();
            }
        }

        /// <summary>
        /// Keeps the browser beside the form while the form is dragged. Nothing moves while the
        /// browser is hidden or the form is minimized or maximized.
        /// </summary>
        protected override void OnMove(EventArgs e)
        {
            base.OnMove(e);

            if (_engine == null)
                return;

            // Only move if browser exists AND is visible AND we're not minimized
            if (_engine.IsVisible && WindowState == FormWindowState.Normal)
            {
                try
                {
                    _engine.MoveBrowserNextTo(this, -15, 1200);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Manual logon that uses IPTB and StartPortTB. It always runs GetActiveCertificates, then
        /// writes that result and logs the certificate list.
        /// </summary>
        private async void LogonBT_Click(object sender, EventArgs e)
        {
            if (_engine == null || _page == null)
            {
                Logger.Log("Playwright is not ready.");
                return;
            }

            string host = IPTB.Text?.Trim();
            if (string.IsNullOrWhiteSpace(host))
            {
                Logger.Log("Please enter a host/IP.");
                return;
            }


            Globals.IP = host;
            // The port is stored as typed text and is not checked as a number.
            Globals.StartPort = StartPortTB.Text;

            // Matches on a substring, so "443" and "8443" both select https, while "80" or "8000"
            // select http.
            if (Globals.StartPort.Contains("443"))
            {
                Globals.HTTPStartCall = "https";
            }
            else
            {
                Globals.HTTPStartCall = "http";
            }

            // Only these two exact port values turn the port-restriction setting on. Other values
            // leave it as it was loaded at start-up.
            if (Globals.StartPort == "8000" || Globals.StartPort == "8443")
            {
                Globals.UseOnlyCanonPorts = true;
            }

            // Runs before every logon, so repeated clicks do not carry over cookies or storage
            // from the previous device.
            await ResetPlaywrightSessionAsync();

            string setCommand = "GetActiveCertificates";

            // The same failure codes as in the automated path apply here. On failure, only the
            // code is logged and no result is written.
            string result = await Logon.DoLogon(_page, host, setCommand, _engine);
            _page = _engine.Page; // keep page matching creds (DoLogon may flip it)
            
            if (result != "-1" && result != "-2" && result != "-3")
            {
                Logger.Log("Login successful.");
                Logger.Log("DeviceType: " + result);

                await Task.Delay(500);

                string certs = await _GetActiveCertificates.GetActiveCertificates(_page);

                if (certs != "Error")
                {
                    Globals.WriteResult(setCommand, "Success," + certs);

                    Logger.Log(certs);
                }
                else
                {
                    Globals.WriteResult(setCommand, "Error reading active certificates.");
                    Logger.Log("Error reading active certificates.");
                }

            }
            else
            {
                Logger.Log("Login result: " + result);
            }   
        }

        /// <summary>
        /// Decides whether the automated path may show a browser. It is false in a non-interactive
        /// process or in session 0, the Windows services session, and the browser then runs
        /// headless.
        /// </summary>
        public static bool IsInteractiveDesktopSession()
        {
            // Must be "user-interactive" and we must not be in session 0.
            return Environment.UserInteractive && Process.GetCurrentProcess().SessionId != 0;
        }
    }
}
