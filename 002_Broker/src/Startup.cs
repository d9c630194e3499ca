/*
 * Configures the broker's ASP.NET Core web host. It sets up MVC with HTTPS required, antiforgery
 * tokens carried in a cookie and a header, and one conventional route to the Broker controller.
 * The request pipeline redirects HTTP to HTTPS, then routes, authorizes and dispatches to
 * endpoints, in that order.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.AspNetCore.Antiforgery;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Http;

namespace Broker
{
    public class Startup
    {
        public Startup(IConfiguration configuration)
        {
            Configuration = configuration;
        }

        public IConfiguration Configuration { get; }

        public void ConfigureServices(IServiceCollection services)
        {
            services.AddMvc(options =>
            {
                // RequireHttpsAttribute rejects or redirects requests to any MVC action that do
                // not use HTTPS.
                options.Filters.Add(new RequireHttpsAttribute());
            });
            services.AddAntiforgery(options =>
            {
                options.Cookie.Name = "_af";
                options.Cookie.HttpOnly = true;
                // The antiforgery cookie is sent only over HTTPS and is hidden from scripts, and
                // clients return the token in the X-XSRF-TOKEN header.
                options.Cookie.SecurePolicy = CookieSecurePolicy.Always;
                options.HeaderName = "X-XSRF-TOKEN";
            });
            services.AddControllers();
        }

        public void Configure(IApplicationBuilder app, IWebHostEnvironment env)
        {
            if (env.IsDevelopment())
            {
                app.UseDeveloperExceptionPage();
            }

            app.UseHttpsRedirection();

            // UseRouting has to come before UseAuthorization and UseEndpoints so that
            // authorization can see the selected endpoint.
            app.UseRouting();

            app.UseAuthorization();
            app.UseCertificateForwarding();

            app.UseEndpoints(endpoints =>
            {
                endpoints.MapControllerRoute(
                    name: "default",
                    pattern: "{action}/{ip?}",
                    defaults: new { controller = "Broker" });
            });
        }
    }
}
