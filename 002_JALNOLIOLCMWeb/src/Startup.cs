/*
 * Registers services and builds the request pipeline. CORS allows every origin, and MVC uses
 * Newtonsoft JSON with property names kept as declared. JWT bearer validation uses the same
 * issuer, audience and INI key that AuthController signs with. Middleware runs in this order:
 * CORS, routing, optional HTTPS redirection, authentication, authorization and controller
 * endpoints, then default and static files from the ui folder. The injected configuration is also
 * exposed statically for Globals.JALNOLIOPath.
 */
using System.Text;
using Microsoft.AspNetCore.Authentication.JwtBearer;
using Microsoft.AspNetCore.Builder;
using Microsoft.Extensions.FileProviders;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.IdentityModel.Tokens;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace JALNOLIO_LCM_Web
{
    public class Startup
    {
        public Startup(IConfiguration configuration)
        {
            Configuration = configuration;
        }

        /// <summary>
        /// Static so Globals can read it; it is null until the host constructs Startup.
        /// </summary>
        internal static IConfiguration Configuration { get; private set; }

        public void ConfigureServices(IServiceCollection services)
        {
            string? pathJalnolio = Configuration.GetSection("Paths:JALNOLIOFolder").Value;
            if (string.IsNullOrEmpty(pathJalnolio) == true)
            {
                Directory.SetCurrentDirectory(AppContext.BaseDirectory);
            }

            //Allow CORS
            services.AddCors(c =>
            {
                // Every origin, method and header is allowed, applied in Configure through this
                // policy name.
                c.AddPolicy("AllowOrigin", options => options.AllowAnyOrigin().AllowAnyMethod().AllowAnyHeader());
            });

            // Add MVC services to the container
            services.AddControllersWithViews()
                    .AddNewtonsoftJson(options =>
                    {
                        options.SerializerSettings.ReferenceLoopHandling = Newtonsoft.Json.ReferenceLoopHandling.Ignore;
                        // DefaultContractResolver keeps property names exactly as declared instead
                        // of the camel case that AddNewtonsoftJson uses by default.
                        options.SerializerSettings.ContractResolver = new DefaultContractResolver();
                    });
            services.AddControllers();
            services.AddDirectoryBrowser();

            // The key is read once at startup, so changing it in the INI file needs a restart.
            // AuthController reads it again for every token.
            string jwtkey = Globals.JWTKey();
            var key = Encoding.UTF8.GetBytes(jwtkey);

            services.AddAuthentication(options =>
            {
                options.DefaultAuthenticateScheme = JwtBearerDefaults.AuthenticationScheme;
                options.DefaultChallengeScheme = JwtBearerDefaults.AuthenticationScheme;
            })
            .AddJwtBearer(options =>
            {
                options.RequireHttpsMetadata = true; // Require HTTPS for the metadata address
                options.SaveToken = true;
                // Tokens must carry the fixed issuer and audience, be unexpired within the default
                // five-minute clock skew, and be signed with this key.
                options.TokenValidationParameters = new TokenValidationParameters
                {
                    ValidateIssuer = true,
                    ValidateAudience = true,
                    ValidateLifetime = true,
                    ValidateIssuerSigningKey = true,
                    ValidIssuer = "jalnolio.local",
                    ValidAudience = "jalnolio.local",
                    IssuerSigningKey = new SymmetricSecurityKey(key)
                };
            });
            services.AddAuthorization();
        }

        public void Configure(IApplicationBuilder app, IWebHostEnvironment env)
        {
            app.UseCors("AllowOrigin");
            // Configure the HTTP request pipeline
            if (env.IsDevelopment())
            {
                app.UseDeveloperExceptionPage();
            }

            app.UseRouting();

            // The key must exist and hold an integer, otherwise int.Parse throws. Only 1 turns
            // redirection on.
            if (int.Parse(Configuration.GetSection("Security:ForceHTTPS").Value) == 1)
            {
                app.UseHttpsRedirection();
            }


            // Add JWT authentication middleware
            app.UseAuthentication();
            // Authentication must run before authorization, and both sit between UseRouting and
            // UseEndpoints so [Authorize] on the matched endpoint is enforced.
            app.UseAuthorization();

            // Configure endpoint routing for API controllers
            app.UseEndpoints(endpoints =>
            {
                endpoints.MapControllers(); // Enable API controllers
            });

            // Must precede UseStaticFiles, since it only rewrites a folder request such as "/" to
            // an index or default file. Static files are served for requests that match no
            // controller.
            app.UseDefaultFiles(new DefaultFilesOptions
            {
                FileProvider = new PhysicalFileProvider(
                        Path.Combine(env.ContentRootPath, "ui")),
                RequestPath = "",
            });

            app.UseStaticFiles(new StaticFileOptions
            {
                FileProvider = new PhysicalFileProvider(
                        Path.Combine(env.ContentRootPath, "ui")),
                RequestPath = "",
            });

        }
    }
}
