// Stand-in for the Access ATO Gateway (AAG), under /aag/. user-auth/onboard gives a JWT it signs
// itself, with an exp claim (lifetime Aag:TokenMinutes, 60 by default): packet type 6 for the
// credentials "id1,id2,id3,sha256-hex(secret)" of settings Aag:Id1, Aag:Id2, Aag:Id3, Aag:Secret;
// packet type 7 for a refresh when the Authorization header holds a valid token it issued.
// batch-lodge takes a JSON payload (PayEvnt and PayEvntEmps) under a valid authorizationtoken
// header and answers Success with a request id, an error code when it cannot read the payload,
// or Unauthorized; batch-lodge?requestId= answers that request's result.
using System.IdentityModel.Tokens.Jwt;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using Microsoft.IdentityModel.Tokens;

public static class Aag
{
    public static void Map(WebApplication app, IConfiguration settings)
    {
        var key = new SymmetricSecurityKey(RandomNumberGenerator.GetBytes(32));
        var handler = new JwtSecurityTokenHandler();
        var credentials = string.Join(",", settings["Id1"], settings["Id2"], settings["Id3"],
            Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(settings["Secret"] ?? ""))).ToLowerInvariant());
        var minutes = int.Parse(settings["TokenMinutes"] ?? "60");
        var lodged = new System.Collections.Concurrent.ConcurrentDictionary<string, int>();

        string Issue() => handler.WriteToken(new JwtSecurityToken("aag", "payroll", null, DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow.AddMinutes(minutes), new SigningCredentials(key, SecurityAlgorithms.HmacSha256)));

        bool Valid(string token)
        {
            try
            {
                handler.ValidateToken(token, new TokenValidationParameters { IssuerSigningKey = key, ValidIssuer = "aag", ValidAudience = "payroll", ClockSkew = TimeSpan.Zero }, out _);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        app.MapPost("/aag/user-auth/onboard", async (HttpRequest r) =>
        {
            var request = JsonNode.Parse(await new StreamReader(r.Body).ReadToEndAsync());
            var packetType = (int)request["packetType"];
            if ((string)request["tertiaryData"] != credentials)
                return Results.Json(new { State = 1, Message = "Unknown credentials" });
            if (packetType == 7 && !Valid(r.Headers.Authorization))
                return Results.Json(new { State = 2, Message = "The token to refresh is not valid" });
            return packetType is 6 or 7 ? Results.Json(new { State = 0, UserIdentifier = Issue() }) : Results.Json(new { State = 3, Message = "Unknown packet type" });
        });

        app.MapPost("/aag/batch-lodge", async (HttpRequest r) =>
        {
            if (!Valid(r.Headers["authorizationtoken"]))
                return Results.Json(new { message = "Unauthorized" }, statusCode: 401);
            int payees;
            try
            {
                var payload = JsonNode.Parse(await new StreamReader(r.Body).ReadToEndAsync());
                payees = payload["PayEvnt"] is JsonObject && payload["PayEvntEmps"] is JsonArray emps && emps.Count > 0 ? emps.Count : throw new FormatException("no PayEvnt with PayEvntEmps");
            }
            catch (Exception e)
            {
                return Results.Json(new { code = 1, message = "The payload could not be read: " + e.Message }, statusCode: 400);
            }
            var requestId = Guid.NewGuid().ToString();
            lodged[requestId] = payees;
            return Results.Json(new { result = "Success", requestId });
        });

        app.MapGet("/aag/batch-lodge", (HttpRequest r, string requestId) =>
            !Valid(r.Headers["authorizationtoken"]) ? Results.Json(new { message = "Unauthorized" }, statusCode: 401)
            : lodged.TryGetValue(requestId, out var payees) ? Results.Json(new { RequestId = requestId, Status = "Success", Message = $"{payees} payee records lodged with the ATO" })
            : Results.NotFound());
    }
}
