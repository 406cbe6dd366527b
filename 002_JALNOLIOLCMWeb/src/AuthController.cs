/*
 * Issues signed JWT bearer tokens for two fixed accounts whose names and passwords come from
 * Globals when the controller is constructed. Login builds a map from username to password and
 * role, looks up the posted name and compares the password exactly. On a match, GenerateJwtToken
 * signs an HMAC-SHA256 token carrying the name and role, using the key from Globals.JWTKey and a
 * lifetime from the Security configuration section. The issuer, audience and key must match what
 * Startup validates, or the issued tokens are rejected.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http.HttpResults;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.IdentityModel.Tokens;
using System;
using System.Collections.Generic;
using System.IdentityModel.Tokens.Jwt;
using System.Security.Claims;
using System.Text;
using JALNOLIO_LCM_Web;

public class LoginModel
{
    public string Username { get; set; }
    public string Password { get; set; }
}

[Route("api/auth")]
[ApiController]
public class AuthController : ControllerBase
{
    private readonly IConfiguration _configuration;

    /// <summary>
    /// Field initializers run whenever the controller is constructed, which in ASP.NET Core is once
    /// per request, so each login reads the INI file again.
    /// </summary>
    public string myAdminUser = Globals.AdminUser();
    public string myAdminPassword = Globals.AdminPassword();
    public string myUserUser = Globals.UserUser();
    public string myUserPassword = Globals.UserPassword();


    public AuthController(IConfiguration configuration)
    {
        _configuration = configuration;
    }

    // Login endpoint to generate JWT
    [HttpPost("login")]
    public IActionResult Login([FromBody] LoginModel model)
    {
        // Credentials read from the settings file
        var users = new Dictionary<string, (string Password, string Role)>
        {
            { myAdminUser, (myAdminPassword, "admin") },
            { myUserUser, (myUserPassword, "user") }
        };

        // The lookup uses the default case-sensitive comparer, and the password check is plain
        // string equality. If both configured usernames are equal, the dictionary initializer
        // throws on the duplicate key.
        if (users.TryGetValue(model.Username, out var user) && model.Password == user.Password)
        {
            // Generate JWT token
            var token = GenerateJwtToken(model.Username, user.Role);
            return Ok(new { token });
        }

        return Unauthorized();  // Incorrect credentials
    }

    // Helper method to generate JWT token
    private string GenerateJwtToken(string username, string role)
    {
        string jwtkey = Globals.JWTKey();
        var key = new SymmetricSecurityKey(Encoding.UTF8.GetBytes(jwtkey));
        IConfigurationSection secSection = _configuration.GetSection("Security");

        // Create claims (attributes associated with the JWT token)
        var claims = new List<Claim>
        {
            new Claim(JwtRegisteredClaimNames.Sub,username),
            new Claim(JwtRegisteredClaimNames.Jti, Guid.NewGuid().ToString()),
            new Claim(ClaimTypes.Role, role)
        };
        // TokenExpiration is in minutes and defaults to 60. Zero or negative values keep 60, so
        // "15" gives a 15-minute token. A non-numeric value makes int.Parse throw.
        var tokenExpiration = secSection["TokenExpiration"];
        var tokenTimeout = "60";
        if (tokenExpiration != null)
        {
            if (int.Parse(tokenExpiration) > 0)
            {
                tokenTimeout = tokenExpiration;
            }
        }

        // Create the token
        var token = new JwtSecurityToken(
            issuer: "jalnolio.local",
            audience: "jalnolio.local",
            claims: claims,
            expires: DateTime.UtcNow.AddMinutes(Convert.ToDouble(tokenTimeout)), // Token expiration
            signingCredentials: new SigningCredentials(key, SecurityAlgorithms.HmacSha256)  // Signing the token
        );

        // Serializes to the compact header.payload.signature form that the client sends back as a
        // bearer token.
        return new JwtSecurityTokenHandler().WriteToken(token); // Return the JWT token as string
    }
}
