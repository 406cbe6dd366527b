// Stand-in for a Canon printer's Remote UI of the keymanage.cgi family (the platform that SELDARIO's
// default branch drives): login page, key list (disp_KeyInfo), key details (load_certdetail,
// PropertyListComponent), CSR generation and install, CA and PKCS#12 registration, SSL/802.1X key use,
// Remote UI TLS switch (secruiedit.cgi), IEEE 802.1X settings (ieee802xedit.cgi) and restart
// (dsdevctrl.cgi). State is kept in memory; keys, CSRs and certificates are real.
// Usage: dotnet DeviceStandIn.dll [--port 8000] [--user 7654321] [--password 7654321] [--model LBP712Cdn] [--serial WDF12345]
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;

var opt = new Dictionary<string, string> { ["port"] = "8000", ["user"] = "7654321", ["password"] = "7654321",
    ["model"] = "LBP712Cdn", ["serial"] = "WDF12345" };
for (int i = 0; i + 1 < args.Length; i += 2) opt[args[i].TrimStart('-')] = args[i + 1];

var device = new Device(opt);
var listener = new HttpListener();
listener.Prefixes.Add("http://127.0.0.1:" + opt["port"] + "/");
listener.Start();
Console.WriteLine("Device stand-in (" + opt["model"] + ", keymanage.cgi Remote UI) on http://127.0.0.1:" + opt["port"] + "/");
while (true)
{
    var ctx = await listener.GetContextAsync();
    _ = Task.Run(() => device.Handle(ctx));
}

class Key
{
    public int Id;
    public string Name;
    public int Use;            // 1 = TLS, 16 = IEEE 802.1X
    public int Status;         // 128 = CSR issued, certificate not yet installed
    public AsymmetricAlgorithm PrivateKey;
    public X509Certificate2 Cert;
    public string CsrPem;
}

class Reply
{
    public int Code = 200;
    public string Body = "";
    public string Location;
    public string Cookie;
    public string Type = "text/html; charset=utf-8";
}

class Device
{
    readonly Dictionary<string, string> opt;
    readonly List<Key> keys = new();
    readonly List<X509Certificate2> caCerts = new();
    readonly Dictionary<string, byte[]> caTemp = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, byte[]> keyTemp = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, string> sessions = new();   // session id -> pending alert text ("" = none)
    int nextId = 1;
    bool ruiSsl = false;
    bool ieeeUse = false;
    string ieeeLogin = "";

    public Device(Dictionary<string, string> opt)
    {
        this.opt = opt;
        // The factory key: a self-signed RSA 2048 certificate used for TLS.
        var rsa = RSA.Create(2048);
        var req = new CertificateRequest("CN=Canon " + opt["model"], rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var cert = req.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(10));
        keys.Add(new Key { Id = nextId++, Name = "Default Key", Use = 1, PrivateKey = rsa, Cert = cert });
    }

    public void Handle(HttpListenerContext ctx)
    {
        Reply r;
        try
        {
            byte[] body;
            using (var ms = new MemoryStream()) { ctx.Request.InputStream.CopyTo(ms); body = ms.ToArray(); }
            lock (this) r = Route(ctx.Request, body);
        }
        catch (Exception ex)
        {
            r = new Reply { Code = 500, Body = "<html><body>" + HttpUtility.HtmlEncode(ex.Message) + "</body></html>" };
        }
        var resp = ctx.Response;
        resp.StatusCode = r.Code;
        resp.Headers["Cache-Control"] = "no-store";
        if (r.Location != null) resp.RedirectLocation = r.Location;
        if (r.Cookie != null) resp.Headers.Add("Set-Cookie", r.Cookie);
        resp.ContentType = r.Type;
        var bytes = Encoding.UTF8.GetBytes(r.Body);
        resp.ContentLength64 = bytes.Length;
        resp.OutputStream.Write(bytes, 0, bytes.Length);
        resp.Close();
    }

    Reply Route(HttpListenerRequest req, byte[] body)
    {
        string path = req.Url.AbsolutePath.ToLowerInvariant();
        var q = HttpUtility.ParseQueryString(req.Url.Query);
        string action = q["Action"] ?? "";

        if (path == "/js/rui.js") return new Reply { Body = Script, Type = "application/javascript" };
        if (path == "/" || path == "/login.html") return LoginPage("");
        if (path == "/login.cgi") return Login(req, body);

        string sid = req.Cookies["com.canon.meap.service.login.session"]?.Value;
        if (sid == null || !sessions.ContainsKey(sid)) return Redirect("/");

        switch (path)
        {
            case "/portal.cgi": return Page(sid, "Portal", "<table id=\"deviceInfo\"><tr><td>Device Name: " + opt["model"] +
                "</td></tr><tr><td>Serial Number: " + opt["serial"] + "</td></tr></table>" +
                "<ul><li><a href=\"keymanage.cgi\">Key and Certificate Settings</a></li><li><a href=\"camanage.cgi\">CA Certificate Settings</a></li>" +
                "<li><a href=\"secrui.cgi\">Remote UI Settings</a></li><li><a href=\"ieee802xedit.cgi\">IEEE 802.1X Settings</a></li>" +
                "<li><a href=\"dsdevctrl.cgi\">Device Control</a></li></ul>");
            case "/keymanage.cgi": return KeyManage(sid, action, q);
            case "/keymanagecsrgen.cgi": return CsrGen(sid, action, q);
            case "/keymanagecsrinst.cgi": return CsrInst(sid, body, req.ContentType);
            case "/keymanageinst.cgi": return TempUpload(sid, body, req.ContentType, keyTemp, "/keymanage.cgi?Action=GET_KEYREG", false) ?? KeyManage(sid, "GET_KEYREG", q);
            case "/camanage.cgi": return CaManage(sid, action, q);
            case "/camanageinst.cgi": return TempUpload(sid, body, req.ContentType, caTemp, "/camanage.cgi?Action=GET_KEYREG", true) ?? CaManage(sid, "GET_KEYREG", q);
            case "/netssl.cgi":
                if (action == "GO_KEYSETUSE_SSL") return SetUse(sid, q["KeyID"], 1);
                return Page(sid, "SSL Settings", "Key used for SSL: " + HttpUtility.HtmlEncode(keys.FirstOrDefault(k => (k.Use & 1) == 1)?.Name ?? "-"));
            case "/ieee802xedit.cgi": return Ieee(sid, action, q);
            case "/secrui.cgi": return Page(sid, "Remote UI Settings", "<h2>Remote UI Settings</h2>" +
                "<div class=\"ContentModule\"><div class=\"ContentOperation\"><fieldset><input type=\"button\" value=\"Edit...\" onclick=\"location.href='secruiedit.cgi'\"></fieldset></div>" +
                "<table><tr><th>Use SSL</th><td><script type=\"text/javascript\">disp_onoff(\"" + (ruiSsl ? "1" : "0") + "\");</script></td></tr></table></div>");
            case "/secruiedit.cgi":
                if (action == "SET_RUISECU")
                {
                    bool on = q["UseRemoteUiSsl"] == "1";
                    if (on && !keys.Any(k => (k.Use & 1) == 1)) return Redirect("/secrui.cgi", sid, "No key is set for SSL.");
                    // Setting the flag changes only what secrui.cgi shows. This stub keeps serving
                    // plain HTTP on its one port, whereas a real device with Remote UI SSL turned
                    // on is reached over HTTPS.
                    ruiSsl = on;
                    Console.WriteLine("Remote UI SSL: " + (on ? "on" : "off"));
                    return Redirect("/secrui.cgi");
                }
                return Page(sid, "Remote UI Settings: Edit", "<form name=\"config_data\" action=\"secruiedit.cgi\" method=\"get\">" +
                    "<input type=\"hidden\" name=\"Action\" value=\"SET_RUISECU\"><label><input type=\"checkbox\" name=\"UseRemoteUiSsl\" value=\"1\"" +
                    (ruiSsl ? " checked" : "") + ">Use SSL</label> <input type=\"submit\" value=\"OK\"></form>");
            case "/dsdevctrl.cgi":
                if (q["CONTROL"] == "HARD_RESET")
                {
                    var page = Page(sid, "Device Control", "<div id=\"mainmessage\">The device is restarting. Log in again after the restart.</div>");
                    // Only the sessions are dropped, and at once. Keys, CA certificates and
                    // settings stay, and the next request is answered straight away, whereas a
                    // real device is unreachable for a while as it restarts.
                    sessions.Clear();
                    Console.WriteLine("Restart");
                    return page;
                }
                return Page(sid, "Device Control", "<a href=\"dsdevctrl.cgi?CONTROL=HARD_RESET\">Restart Device</a>");
        }
        return new Reply { Code = 404, Body = "<html><head><title>404 Not Found</title></head><body>HTTP 404 Not Found</body></html>" };
    }

    // ---------- login ----------

    Reply LoginPage(string message) => new Reply
    {
        Body = "<html><head><title>Remote UI: Login: " + opt["model"] + "</title></head><body><div id=\"contents\">" +
            (message == "" ? "" : "<p class=\"ErrorMessage\">" + message + "</p>") +
            "<form name=\"LoginForm\" action=\"/login.cgi\" method=\"post\">" +
            "<input type=\"text\" name=\"USERNAME\" id=\"USERNAME\"> <input type=\"password\" name=\"PASSWORD\" id=\"PASSWORD\"> " +
            "<input type=\"submit\" id=\"submitButton\" value=\"Log In\"></form></div></body></html>"
    };

    Reply Login(HttpListenerRequest req, byte[] body)
    {
        var f = HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body));
        if (f["USERNAME"] != opt["user"] || f["PASSWORD"] != opt["password"])
            return LoginPage("The user name or password is incorrect.");
        string sid = Guid.NewGuid().ToString("N");
        sessions[sid] = "";
        var r = Redirect("/portal.cgi");
        r.Code = 303;
        r.Cookie = "com.canon.meap.service.login.session=" + sid + "; Path=/";
        return r;
    }

    // ---------- keys ----------

    Reply KeyManage(string sid, string action, System.Collections.Specialized.NameValueCollection q)
    {
        Key key = keys.FirstOrDefault(k => k.Id.ToString() == q["KeyID"]);
        switch (action)
        {
            case "GO_KEY_DETAIL":
                if (key == null) return Redirect("/keymanage.cgi", sid, "The key was not found.");
                return Page(sid, "Key and Certificate Details", "<h2>" + HttpUtility.HtmlEncode(key.Name) + "</h2>" + Details(key) +
                    "<div class=\"ContentOperation\"><input type=\"button\" value=\"Back\" onclick=\"history.back()\"></div>");
            case "GO_KEY_KEYDEL":
                if (key == null) return Redirect("/keymanage.cgi", sid, "The key was not found.");
                if (key.Use != 0) return Redirect("/keymanage.cgi", sid, "The key is in use and cannot be deleted.");
                keys.Remove(key);
                Console.WriteLine("Key deleted: " + key.Name);
                return Redirect("/keymanage.cgi");
            case "GET_KEYREG":
                return Page(sid, "Register Key and Certificate", "<h2>Key and Certificate Files</h2><table>" +
                    string.Concat(keyTemp.Keys.Select(n => "<script type=\"text/javascript\">disp_instkeyinfo('" + n + "');</script>")) + "</table>" +
                    UploadForm("keymanageinst.cgi", "PFX"));
            case "GO_KEY_INSTKEYDEL":
                keyTemp.Remove(TempName(keyTemp, q["FileName"]) ?? "");
                return Redirect("/keymanage.cgi?Action=GET_KEYREG");
            case "SET_KEYPASSWD":
                return RegisterPkcs12(sid, q["FileName"], q["KeyName"] ?? "", q["KeyPasswd"] ?? "");
        }
        var sb = new StringBuilder("<h2>Key and Certificate Settings</h2><table class=\"ListComponent\"><tbody>" +
            "<tr><th>Key Name</th><th>Key Usage</th><th>Key Algorithm</th><th></th></tr>");
        foreach (var k in keys)
            sb.Append("<script type=\"text/javascript\">disp_KeyInfo(" + k.Id + ",'" + k.Name + "'," + k.Use + "," + k.PrivateKey.KeySize + "," + k.Status +
                ",'" + (k.PrivateKey is RSA ? "RSA" : "ECDSA") + "');</script>");
        sb.Append("</tbody></table><a href=\"keymanageCsrGen.cgi\">Generate Key...</a> <a href=\"keymanage.cgi?Action=GET_KEYREG\">Register Key and Certificate...</a>");
        return Page(sid, "Key and Certificate Settings", sb.ToString());
    }

    static string Details(Key k)
    {
        if (k.Cert == null)
            return "<p>Certificate Signing Request</p><textarea name=\"CsrData\" rows=\"20\" cols=\"70\" readonly>" + k.CsrPem + "</textarea>";
        var c = k.Cert;
        string Hidden(string label, string value) => "<td><span class=\"Hidden\">" + label + "</span>" + HttpUtility.HtmlEncode(value) + "</td>";
        return "<table class=\"PropertyListComponent\"><tbody>" +
            "<tr><th>Version</th><td>V" + c.Version + "</td></tr>" +
            "<tr><th>Serial Number</th>" + Hidden("Serial Number:", c.SerialNumber) + "</tr>" +
            "<tr><th>Signature Algorithm</th><td>" + c.SignatureAlgorithm.FriendlyName + "</td></tr>" +
            "<tr><th>Issued To</th><td>" + HttpUtility.HtmlEncode(c.Subject) + "</td></tr>" +
            "<tr><th>Validity Start Date</th>" + Hidden("Validity Start Date:", c.NotBefore.ToString("MM / dd yyyy")) + "</tr>" +
            "<tr><th>Validity End Date</th>" + Hidden("Validity End Date:", c.NotAfter.ToString("yyyy MM / dd")) + "</tr>" +
            "<tr><th>Issuer</th><td>" + HttpUtility.HtmlEncode(c.Issuer) + "</td></tr>" +
            "<tr><th>Public Key</th><td>" + (k.PrivateKey is RSA ? "RSA " : "ECDSA ") + k.PrivateKey.KeySize + " bits</td></tr>" +
            "<tr><th>Thumbprint (SHA1)</th><td>" + c.Thumbprint + "</td></tr></tbody></table>";
    }

    Reply CsrGen(string sid, string action, System.Collections.Specialized.NameValueCollection q)
    {
        if (action != "SET_NEWKEY")
            return Page(sid, "Generate Key", "<form name=\"config_data\" action=\"keymanageCsrGen.cgi\" method=\"get\">" +
                "<input type=\"hidden\" name=\"Action\" value=\"SET_NEWKEY\"><input type=\"hidden\" name=\"KeyID\" value=\"0\">" +
                string.Concat(new[] { "KeyName", "SignatureAlgorithm", "KeyLength", "CertCountry", "CertState", "CertLocation", "CertOrg", "CertOrgUnit", "CertShareName" }
                    .Select(n => n + " <input type=\"text\" name=\"" + n + "\"><br>")) + "<input type=\"submit\" value=\"OK\"></form>");

        string name = q["KeyName"] ?? "";
        string err = null;
        HashAlgorithmName hash = q["SignatureAlgorithm"] switch
        {
            "1" => HashAlgorithmName.SHA256, "2" => HashAlgorithmName.SHA384, "3" => HashAlgorithmName.SHA512, _ => default
        };
        if (name == "" || name.Length > 24 || name.Contains('\'')) err = "Enter a key name of up to 24 characters.";
        else if (keys.Any(k => k.Name == name)) err = "A key with this name is already registered.";
        else if (hash.Name == null) err = "Select a signature algorithm.";
        else if (string.IsNullOrEmpty(q["CertShareName"])) err = "Enter the common name.";
        else if ((q["CertCountry"] ?? "").Length != 2) err = "Enter a two-letter country code.";
        AsymmetricAlgorithm pk = err != null ? null : q["KeyLength"] switch
        {
            "0" => RSA.Create(512), "1" => RSA.Create(1024), "2" => RSA.Create(2048), "3" => RSA.Create(4096),
            "4" => ECDsa.Create(ECCurve.NamedCurves.nistP256), "5" => ECDsa.Create(ECCurve.NamedCurves.nistP384),
            "6" => ECDsa.Create(ECCurve.NamedCurves.nistP521), _ => null
        };
        if (err == null && pk == null) err = "Select a key length.";
        if (err != null) return Redirect("/keymanageCsrGen.cgi", sid, err);

        var dn = new X500DistinguishedNameBuilder();
        dn.AddCountryOrRegion(q["CertCountry"]);
        if (!string.IsNullOrEmpty(q["CertState"])) dn.AddStateOrProvinceName(q["CertState"]);
        if (!string.IsNullOrEmpty(q["CertLocation"])) dn.AddLocalityName(q["CertLocation"]);
        if (!string.IsNullOrEmpty(q["CertOrg"])) dn.AddOrganizationName(q["CertOrg"]);
        if (!string.IsNullOrEmpty(q["CertOrgUnit"])) dn.AddOrganizationalUnitName(q["CertOrgUnit"]);
        dn.AddCommonName(q["CertShareName"]);
        var csr = pk is RSA rsa ? new CertificateRequest(dn.Build(), rsa, hash, RSASignaturePadding.Pkcs1)
                                : new CertificateRequest(dn.Build(), (ECDsa)pk, hash);
        var key = new Key { Id = nextId++, Name = name, Status = 128, PrivateKey = pk, CsrPem = csr.CreateSigningRequestPem() };
        keys.Add(key);
        Console.WriteLine("CSR generated: " + name + " " + csr.SubjectName.Name);
        return Page(sid, "Key and Certificate Signing Request (CSR)", "<h2>Key and Certificate Signing Request (CSR)</h2>" +
            "<p>The CSR for " + HttpUtility.HtmlEncode(name) + " has been generated.</p><form name=\"csr\"><textarea name=\"CsrData\" rows=\"20\" cols=\"70\" readonly>" +
            key.CsrPem + "</textarea></form><a href=\"keymanage.cgi\">Back</a>");
    }

    Reply CsrInst(string sid, byte[] body, string contentType)
    {
        var parts = Multipart(body, contentType);
        Key key = keys.FirstOrDefault(k => parts.TryGetValue("KeyID", out var id) && k.Id.ToString() == Text(id.Data));
        if (!parts.TryGetValue("Action", out var a) || Text(a.Data) != "SET_DETAIL_REGIST_INST" || key == null || key.Status != 128)
            return Redirect("/keymanage.cgi", sid, "No CSR is waiting for this key.");
        if (!parts.TryGetValue("CsrFile", out var file)) return Redirect("/keymanage.cgi", sid, "Select a certificate file.");
        var cert = LoadCert(file.Data);
        if (cert == null) return Redirect("/keymanage.cgi", sid, "The certificate file is invalid.");
        if (!cert.PublicKey.ExportSubjectPublicKeyInfo().AsSpan().SequenceEqual(key.PrivateKey.ExportSubjectPublicKeyInfo()))
            return Redirect("/keymanage.cgi", sid, "The certificate does not match the key of the CSR.");
        key.Cert = cert;
        key.Status = 0;
        Console.WriteLine("Certificate installed: " + key.Name + " " + cert.Subject);
        return Redirect("/keymanage.cgi");
    }

    Reply RegisterPkcs12(string sid, string fileName, string keyName, string password)
    {
        string n = TempName(keyTemp, fileName);
        if (n == null) return Redirect("/keymanage.cgi", sid, "The key file was not found.");
        if (keyName == "" || keyName.Length > 24 || keyName.Contains('\'') || keys.Any(k => k.Name == keyName))
            return Redirect("/keymanage.cgi", sid, "The key name is invalid or already registered.");
        X509Certificate2 cert;
        try { cert = X509CertificateLoader.LoadPkcs12(keyTemp[n], password, X509KeyStorageFlags.Exportable); }
        catch (CryptographicException) { return Redirect("/keymanage.cgi", sid, "The password is incorrect or the key file is invalid."); }
        AsymmetricAlgorithm pk = (AsymmetricAlgorithm)cert.GetRSAPrivateKey() ?? cert.GetECDsaPrivateKey();
        if (pk == null) return Redirect("/keymanage.cgi", sid, "The key file holds no private key.");
        keys.Add(new Key { Id = nextId++, Name = keyName, PrivateKey = pk, Cert = cert });
        Console.WriteLine("Key registered: " + keyName + " " + cert.Subject);
        return Redirect("/keymanage.cgi");
    }

    Reply SetUse(string sid, string keyId, int flag)
    {
        Key key = keys.FirstOrDefault(k => k.Id.ToString() == keyId);
        if (key == null || key.Cert == null) return Redirect("/keymanage.cgi", sid, "This key has no certificate.");
        foreach (var k in keys) k.Use &= ~flag;
        key.Use |= flag;
        Console.WriteLine((flag == 1 ? "SSL" : "IEEE 802.1X") + " key: " + key.Name);
        return Redirect("/keymanage.cgi");
    }

    Reply Ieee(string sid, string action, System.Collections.Specialized.NameValueCollection q)
    {
        if (action == "GO_KEYSETUSE_IEEE") return SetUse(sid, q["KeyID"], 16);
        if (action == "SET_IEEE")
        {
            bool on = q["IEEE802XUse"] == "1";
            string login = q["XLoginName"] ?? "";
            if (on && q["TLSUse"] == "1" && (login == "" || !keys.Any(k => (k.Use & 16) == 16)))
                return Redirect("/ieee802xedit.cgi", sid, "EAP-TLS needs a login name and a key set for IEEE 802.1X.");
            ieeeUse = on;
            ieeeLogin = login;
            Console.WriteLine("IEEE 802.1X: " + (on ? "on, login " + login : "off"));
            return Redirect("/ieee802xedit.cgi");
        }
        return Page(sid, "IEEE 802.1X Settings", "<form name=\"config_data\" action=\"ieee802xedit.cgi\" method=\"get\">" +
            "<input type=\"hidden\" name=\"Action\" value=\"SET_IEEE\"><label><input type=\"checkbox\" name=\"dispIEEEUse\"" + (ieeeUse ? " checked" : "") +
            ">Use IEEE 802.1X</label><br>Login Name <input type=\"text\" name=\"XLoginName\" value=\"" + HttpUtility.HtmlAttributeEncode(ieeeLogin) + "\"><br>" +
            "Key used: " + HttpUtility.HtmlEncode(keys.FirstOrDefault(k => (k.Use & 16) == 16)?.Name ?? "-") + " <input type=\"submit\" value=\"OK\"></form>");
    }

    // ---------- CA certificates ----------

    Reply CaManage(string sid, string action, System.Collections.Specialized.NameValueCollection q)
    {
        switch (action)
        {
            case "GET_KEYREG":
                return Page(sid, "Register CA Certificate", "<h2>CA Certificate Files</h2><table>" +
                    string.Concat(caTemp.Keys.Select(n => "<script type=\"text/javascript\">disp_InstCAInfo('" + n + "');</script>")) + "</table>" +
                    UploadForm("camanageinst.cgi", "CERT"));
            case "GO_CA_INSTKEYDEL":
                caTemp.Remove(TempName(caTemp, q["FileName"]) ?? "");
                return Redirect("/camanage.cgi?Action=GET_KEYREG");
            case "GO_INSTKEYREG":
                string n = TempName(caTemp, q["FileName"]);
                if (n == null) return Redirect("/camanage.cgi", sid, "The CA certificate file was not found.");
                var cert = LoadCert(caTemp[n]);
                if (caCerts.Any(c => c.Thumbprint == cert.Thumbprint)) return Redirect("/camanage.cgi", sid, "This CA certificate is already registered.");
                caCerts.Add(cert);
                Console.WriteLine("CA certificate registered: " + cert.Subject);
                return Redirect("/camanage.cgi");
        }
        return Page(sid, "CA Certificate Settings", "<h2>CA Certificate Settings</h2><table class=\"ListComponent\"><tbody><tr><th>Issued To</th><th>Validity End Date</th></tr>" +
            string.Concat(caCerts.Select(c => "<tr><td>" + HttpUtility.HtmlEncode(c.Subject) + "</td><td>" + c.NotAfter.ToString("yyyy MM / dd") + "</td></tr>")) +
            "</tbody></table><a href=\"camanage.cgi?Action=GET_KEYREG\">Register CA Certificate...</a>");
    }

    // Both temp stores keep uploaded files under their lower-cased short name.
    Reply TempUpload(string sid, byte[] body, string contentType, Dictionary<string, byte[]> store, string back, bool isCert)
    {
        var parts = Multipart(body, contentType);
        if (!parts.TryGetValue("KeyFile", out var file) || file.FileName == "") return Redirect(back, sid, "Select a file.");
        if (isCert && LoadCert(file.Data) == null) return Redirect(back, sid, "The certificate file is invalid.");
        store[file.FileName.ToLowerInvariant()] = file.Data;
        return null;   // stored: the caller answers the file list itself, without a redirect
    }

    static string TempName(Dictionary<string, byte[]> store, string fileName)
    {
        if (string.IsNullOrEmpty(fileName)) return null;
        string f = Path.GetFileName(fileName).ToLowerInvariant();
        int first = f.IndexOf('.'), last = f.LastIndexOf('.');
        string shortName = first > 0 && last > first ? f.Substring(0, first) + f.Substring(last) : f;
        return store.ContainsKey(f) ? f : store.ContainsKey(shortName) ? shortName : null;
    }

    static string UploadForm(string action, string storeType) =>
        "<form name=\"upload\" action=\"" + action + "\" method=\"post\" enctype=\"multipart/form-data\"><input type=\"hidden\" name=\"StoreType\" value=\"" + storeType +
        "\"><input type=\"file\" name=\"KeyFile\"> <input type=\"submit\" value=\"Add\"></form>";

    static X509Certificate2 LoadCert(byte[] data)
    {
        try
        {
            string text = Encoding.ASCII.GetString(data);
            return text.Contains("-----BEGIN CERTIFICATE-----") ? X509Certificate2.CreateFromPem(text) : X509CertificateLoader.LoadCertificate(data);
        }
        catch (CryptographicException) { return null; }
    }

    // Splits a multipart body on the boundary from Content-Type. The delimiter may come with or
    // without the leading "--", and a CRLF may stand before the first one.
    static Dictionary<string, (string FileName, byte[] Data)> Multipart(byte[] body, string contentType)
    {
        var result = new Dictionary<string, (string, byte[])>();
        var m = Regex.Match(contentType ?? "", "boundary=\"?([^\";]+)");
        if (!m.Success) return result;
        byte[] b = Encoding.ASCII.GetBytes(m.Groups[1].Value);
        int pos = body.AsSpan().IndexOf(b);
        while (pos >= 0)
        {
            int start = pos + b.Length;
            int next = body.AsSpan(start).IndexOf(b);
            if (next < 0) break;
            var seg = body.AsSpan(start, next);
            pos = start + next;
            if (seg.StartsWith("\r\n"u8)) seg = seg[2..];
            if (seg.EndsWith("--"u8)) seg = seg[..^2];
            if (seg.EndsWith("\r\n"u8)) seg = seg[..^2];
            int hdrEnd = seg.IndexOf("\r\n\r\n"u8);
            if (hdrEnd < 0) continue;
            string headers = Encoding.ASCII.GetString(seg[..hdrEnd]);
            var name = Regex.Match(headers, "name=\"([^\"]*)\"");
            var fileName = Regex.Match(headers, "filename=\"([^\"]*)\"");
            if (name.Success) result[name.Groups[1].Value] = (fileName.Success ? fileName.Groups[1].Value : null, seg[(hdrEnd + 4)..].ToArray());
        }
        return result;
    }

    static string Text(byte[] data) => Encoding.UTF8.GetString(data);

    // ---------- page frame ----------

    Reply Redirect(string location, string sid = null, string alert = null)
    {
        if (sid != null && alert != null && sessions.ContainsKey(sid)) sessions[sid] = alert;
        return new Reply { Code = 302, Location = location };
    }

    // A message left by the last request is shown once, as a JavaScript alert.
    Reply Page(string sid, string title, string content)
    {
        string alert = sessions.TryGetValue(sid, out var a) ? a : "";
        if (alert != "") sessions[sid] = "";
        return new Reply
        {
            Body = "<html><head><meta charset=\"utf-8\"><title>Remote UI: " + title + ": " + opt["model"] + "</title>" +
                "<script type=\"text/javascript\" src=\"/js/rui.js\"></script></head><body><div id=\"contents\">" + content + "</div>" +
                (alert == "" ? "" : "<script type=\"text/javascript\">alert(" + System.Text.Json.JsonSerializer.Serialize(alert) + ");</script>") +
                "</body></html>"
        };
    }

    const string Script = @"function disp_KeyInfo(id, name, use, len, status, alg) {
  var u = [];
  if (use & 1) u.push('SSL');
  if (use & 16) u.push('IEEE 802.1X');
  document.write('<tr><td><a href=""javascript:load_certdetail(' + id + ')"">' + name + '</a></td><td>' +
    ((status & 128) ? 'CSR issued' : (u.length ? u.join(', ') : '-')) + '</td><td>' + alg + ' ' + len + '</td>' +
    '<td><a href=""keymanage.cgi?Action=GO_KEY_KEYDEL&KeyID=' + id + '"">Delete</a></td></tr>');
}
function load_certdetail(id) { location.href = 'keymanage.cgi?Action=GO_KEY_DETAIL&KeyID=' + id; }
function disp_InstCAInfo(f) {
  document.write('<tr><td>' + f + '</td><td><a href=""camanage.cgi?Action=GO_INSTKEYREG&FileName=' + encodeURIComponent(f) + '"">Register</a> ' +
    '<a href=""camanage.cgi?Action=GO_CA_INSTKEYDEL&FileName=' + encodeURIComponent(f) + '"">Delete</a></td></tr>');
}
function disp_instkeyinfo(f) {
  document.write('<tr><td>' + f + '</td><td><a href=""keymanage.cgi?Action=GO_KEY_INSTKEYDEL&FileName=' + encodeURIComponent(f) + '"">Delete</a></td></tr>');
}
function disp_onoff(v) { document.write(v == '1' ? 'On' : 'Off'); }
";
}
