// Stands in for Solnonex, the bank statement service that 001's Solnonex.Start signs in to and reads
// bank transactions (bank_account_data) and bank account configurations (bank_account_configuration)
// from. Served on its own plain HTTP port on 127.0.0.1 (the Kestrel "Solnonex" endpoint); the
// caller's BasePath points at it. The account is the "Solnonex" settings. Rows come in through each
// list's _add endpoint, with the same token and API key as the lists.
using System.Globalization;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.Json.Nodes;

static class Solnonex
{
    static readonly object Gate = new();
    static readonly HashSet<string> Tokens = new();
    static readonly Dictionary<string, List<JsonObject>> Tables = new()
    {
        ["bank_account_data"] = new(), ["bank_account_configuration"] = new(),
    };

    public static void Map(WebApplication app)
    {
        var account = app.Configuration.GetSection("Solnonex");
        int port = new Uri(app.Configuration["Kestrel:Endpoints:Solnonex:Url"]!).Port;
        var site = app.MapGroup("").RequireHost($"*:{port}");

        site.MapPost("/ws/login", async (HttpContext ctx) =>
        {
            var form = await ctx.Request.ReadFormAsync();
            if (form["username"] != account["UserName"] || form["password"] != account["Password"]
                || form["solnonex_api_key"] != account["ApiKey"])
                return Results.Json(new { status = false, message = "Kullanıcı adı, parola veya API anahtarı hatalı" }, statusCode: 401);
            var token = Convert.ToHexString(RandomNumberGenerator.GetBytes(24));
            lock (Gate) Tokens.Add(token);
            return Results.Json(new
            {
                status = true, data = new { created_at = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), token }, message = "",
            });
        });

        var signedIn = site.MapGroup("").AddEndpointFilter(async (c, next) =>
        {
            var headers = c.HttpContext.Request.Headers;
            bool known;
            lock (Gate) known = Tokens.Contains(headers.Authorization.ToString());
            if (!known || headers["Apikey"] != account["ApiKey"])
                return Results.Json(new { status = false, message = "Yetkisiz" }, statusCode: 401);
            return await next(c);
        });

        foreach (var name in Tables.Keys)
        {
            signedIn.MapPost($"/{name}/{name}_list", async (HttpContext ctx) =>
            {
                var q = JsonNode.Parse(await new StreamReader(ctx.Request.Body).ReadToEndAsync())?.AsObject() ?? new JsonObject();
                // The library asks for rows whose field is greater than a value, ascending by a field.
                var filters = ((JsonArray?)q["filters"] ?? new JsonArray()).Select(f => f!.AsObject()).ToList();
                if (filters.Any(f => (string?)f["operator"] != ">"))
                    return Results.Json(new { status = false, message = "Geçersiz operatör" }, statusCode: 400);
                IEnumerable<JsonObject> rows;
                lock (Gate) rows = Tables[name].Select(r => r.DeepClone().AsObject()).ToList();
                foreach (var f in filters)
                {
                    string field = (string)f["field"]!, value = f["value"]?.ToString() ?? "";
                    rows = rows.Where(r => Compare(r[field]?.ToString(), value) > 0).ToList();
                }
                foreach (var s in (JsonArray?)q["sorting"] ?? new JsonArray())
                {
                    string field = (string)s!["field"]!;
                    rows = rows.OrderBy(r => r[field]?.ToString(), Comparer);
                }
                var data = new JsonArray(rows.Skip(Number(q["offset"])).Take(Number(q["limit"])).ToArray<JsonNode?>());
                return Results.Json(new JsonObject { ["status"] = true, ["data"] = data });
            });

            signedIn.MapPost($"/{name}/{name}_add", async (HttpContext ctx) =>
            {
                var row = JsonNode.Parse(await new StreamReader(ctx.Request.Body).ReadToEndAsync())!.AsObject();
                lock (Gate)
                {
                    row["id"] = (Tables[name].Count + 1).ToString(CultureInfo.InvariantCulture);
                    Tables[name].Add(row);
                    return Results.Json(new JsonObject { ["status"] = true, ["data"] = row.DeepClone() });
                }
            });
        }
    }

    static int Number(JsonNode? n) => int.Parse(n!.ToString(), CultureInfo.InvariantCulture);

    // Numbers (ids, amounts) compare by value, anything else as text.
    static readonly Comparer<string?> Comparer = Comparer<string?>.Create(Compare);

    static int Compare(string? a, string? b)
    {
        if (decimal.TryParse(a, NumberStyles.Number, CultureInfo.InvariantCulture, out var x)
            && decimal.TryParse(b, NumberStyles.Number, CultureInfo.InvariantCulture, out var y))
            return x.CompareTo(y);
        return string.CompareOrdinal(a, b);
    }
}
