/*
 * Starts the web host as a Windows service with Startup as its configuration class. Kestrel
 * listens on all addresses on two ports read from appsettings.json. The second port uses TLS only
 * when a certificate file is configured, with its password decrypted from the INI file.
 */
using System.Net;
using Microsoft.AspNetCore;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Server.Kestrel.Core;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Hosting.WindowsServices;
using System.IO;

namespace JALNOLIO_LCM_Web
{
    public class Program
    {

        public static void Main(string[] args)
        {
            // The service host starts in the system folder, so relative paths and JALNOLIOPath depend
            // on this running first.
            Directory.SetCurrentDirectory(AppContext.BaseDirectory);
            // Build runs Startup, which fills Startup.Configuration, before Run begins accepting
            // requests.
            CreateHostBuilder(args).Build().Run();
        }

        public static IHostBuilder CreateHostBuilder(string[] args) =>
            Host.CreateDefaultBuilder(args)
                .ConfigureWebHostDefaults(webBuilder =>
                {
                    webBuilder.UseContentRoot(AppContext.BaseDirectory); // Use the application folder as content root
                    webBuilder.UseStartup<Startup>();
                    // Kestrel reads appsettings.json on its own here. A missing port key passes
                    // null to int.Parse, which throws at startup.
                    webBuilder.UseKestrel(serverOptions =>
                    {
                        // Build configuration for Kestrel
                        var config = new ConfigurationBuilder()
                            .SetBasePath(AppContext.BaseDirectory)
                            .AddJsonFile("appsettings.json", optional: false, reloadOnChange: true)
                            .Build();

                        // Configure HTTP
                        serverOptions.Listen(IPAddress.Any, int.Parse(config["Ports:HTTPPort"]));

                        // Configure HTTPS
                        serverOptions.Listen(IPAddress.Any, int.Parse(config["Ports:HTTPSPort"]), listenOptions =>
                        {
                            // Without a certificate name, the second port still listens but serves
                            // plain HTTP.
                            if (!string.IsNullOrEmpty(config["Security:CertificateName"]))
                            {
                                listenOptions.UseHttps(config["Security:CertificateName"], Globals.CertPass());
                            }
                            listenOptions.Protocols = HttpProtocols.Http1; // Ensure HTTPS uses HTTP/1.1
                        });
                    });
                })
                .UseWindowsService();
    }

}
