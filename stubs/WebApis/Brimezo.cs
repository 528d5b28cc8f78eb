// Stands in for Brimezo, the online order site that 008's BiLogin, OrdersBrimezo, BrimezoOrderInfo,
// BrimezoStatus and BrimezoSend call: a store signs in with the account in the "Brimezo" settings,
// reads its pending orders and their lines, moves them through their statuses, reports its busy
// level and sends its products and stock. Customers place orders, follow them and see the store's
// products through the customer endpoints at the end.
using System.Text.Json;
using System.Text.Json.Nodes;

/// <summary>
/// Reads the Brimezo settings section, binds every route to its Host, and keeps all orders, lines,
/// products, stock, busy levels and sessions in static collections guarded by the single Gate lock.
/// The login route compares the body's e, p and c fields and the c query value with the settings.
/// It then stores a random session id against the configured store id and returns it as a cookie.
/// An endpoint filter turns that cookie back into the store id and puts it in HttpContext.Items,
/// where Store reads it, so every store route needs a prior login. Placing an order takes each id
/// from the shared lastId counter, so orders, lines, notes and bundled items never share an id;
/// line amounts are quantity times price plus notes, and fees and bundled items add to the order
/// total. Status posts set the mapped status only while the order is below 5, which also bounds the
/// pending list, and the store view joins products with stock by barcode, showing 0 where no stock
/// was sent.
/// </summary>
static class Brimezo
{
    const string SessionCookie = "brimezo_oturum";
    static readonly JsonSerializerOptions Json = new(JsonSerializerDefaults.Web);
    static readonly object Gate = new();
    static readonly Dictionary<string, int> Sessions = new();
    static readonly SortedDictionary<long, JsonObject> Orders = new();
    static readonly Dictionary<long, JsonArray> Lines = new();
    static readonly Dictionary<string, JsonObject> Products = new();
    static readonly Dictionary<string, JsonNode?> Stock = new();
    static readonly Dictionary<int, int> BusyLevel = new();
    static long lastId;

    static readonly Dictionary<int, string> StatusNames = new()
    {
        [1] = "Yeni", [2] = "Onaylandı", [3] = "Hazırlanıyor", [4] = "Yolda",
        [5] = "Teslim edildi", [6] = "Reddedildi", [8] = "Teslimat sorunu",
    };

    public static void Map(WebApplication app)
    {
        var account = app.Configuration.GetSection("Brimezo");
        int storeId = account.GetValue<int>("StoreId");
        var site = app.MapGroup("").RequireHost(account["Host"]!);

        site.MapPost("/api/pos/login", async (HttpContext ctx) =>
        {
            var a = await Body<JsonObject>(ctx);
            if ((string?)a?["e"] != account["Email"] || (string?)a?["p"] != account["Password"]
                || (string?)a?["c"] != account["Company"] || ctx.Request.Query["c"] != account["Company"])
                return Results.Json(new { message = "E-posta, parola veya firma kodu hatalı" }, statusCode: 401);
            var session = Guid.NewGuid().ToString("N");
            lock (Gate) Sessions[session] = storeId;
            ctx.Response.Cookies.Append(SessionCookie, session, new CookieOptions { HttpOnly = true, Secure = true });
            var now = DateTime.UtcNow;
            return Results.Json(new
            {
                api = ctx.Request.Host.Value, type = 1, changedAt = now, company = account["Company"],
                store = account["StoreName"], until = now.AddDays(1),
            });
        });

        var pos = site.MapGroup("").AddEndpointFilter(async (c, next) =>
        {
            int? store = null;
            lock (Gate)
                if (c.HttpContext.Request.Cookies.TryGetValue(SessionCookie, out var s) && Sessions.TryGetValue(s, out var id))
                    store = id;
            if (store == null) return Results.Json(new { message = "Oturum yok" }, statusCode: 401);
            c.HttpContext.Items["store"] = store.Value;
            return await next(c);
        });

        pos.MapGet("/api/pos/bekleyen", (HttpContext ctx) =>
        {
            var list = new JsonArray();
            lock (Gate)
                foreach (var o in Orders.Values)
                    if ((int)o["storeId"]! == Store(ctx) && (int)o["status"]! < 5)
                        list.Add(o.DeepClone());
            return Results.Json(list);
        });

        pos.MapGet("/api/siparis/urunler", (HttpContext ctx) =>
        {
            var filters = JsonNode.Parse(ctx.Request.Query["filters"].ToString())!;
            long id = (long)filters["siparisId"]!;
            lock (Gate)
                return Orders.TryGetValue(id, out var o) && (int)o["storeId"]! == Store(ctx)
                    ? Results.Json(Lines[id].DeepClone())
                    : Results.Json(new { message = "Sipariş yok" }, statusCode: 404);
        });

        foreach (var (path, status) in new[] { ("/api/pos/kabul", 2), ("/api/pos/basla", 3), ("/api/pos/teslimatbasla", 4),
                                               ("/api/pos/teslimedildi", 5), ("/api/siparis/reddet", 6), ("/api/pos/teslimatsorun", 8) })
            pos.MapPost(path, async (HttpContext ctx) =>
            {
                var m = (await Body<JsonObject>(ctx))!;
                long id = (long)m["id"]!;
                lock (Gate)
                {
                    if ((int?)m["storeId"] != Store(ctx) || !Orders.TryGetValue(id, out var o) || (int)o["storeId"]! != Store(ctx))
                        return Results.Json(new { message = "Sipariş yok" }, statusCode: 404);
                    if ((int)o["status"]! >= 5)
                        return Results.Json(new { message = "Sipariş kapanmış: " + o["statusName"] }, statusCode: 409);
                    o["status"] = status;
                    o["statusName"] = StatusNames[status];
                    o["updatedAt"] = DateTime.UtcNow;
                    foreach (var key in new[] { "notes", "carrierId", "carrierName", "problem" })
                        if (m[key] != null) o[key] = m[key]!.DeepClone();
                }
                return Results.Ok();
            });

        pos.MapPost("/api/pos/yogunluk", async (HttpContext ctx) =>
        {
            var m = (await Body<JsonObject>(ctx))!;
            lock (Gate) BusyLevel[Store(ctx)] = (int)m["status"]!;
            return Results.Ok();
        });

        pos.MapPost("/api/satis/urunkart", async (HttpContext ctx) =>
        {
            var list = (await Body<List<JsonObject>>(ctx))!;
            if (list.Any(u => string.IsNullOrEmpty((string?)u["Barkod"])))
                return Results.Json(new { message = "Barkod boş" }, statusCode: 400);
            lock (Gate)
                foreach (var u in list)
                    if ((bool?)u["Silindi"] == true) Products.Remove((string)u["Barkod"]!);
                    else Products[(string)u["Barkod"]!] = u;
            return Results.Ok();
        });

        pos.MapPost("/api/satis/rafmiktar", async (HttpContext ctx) =>
        {
            var list = (await Body<List<JsonObject>>(ctx))!;
            if (list.Any(s => string.IsNullOrEmpty((string?)s["Barkod"])))
                return Results.Json(new { message = "Barkod boş" }, statusCode: 400);
            lock (Gate)
                foreach (var s in list) Stock[(string)s["Barkod"]!] = s["Miktar"]?.DeepClone();
            return Results.Ok();
        });

        // Customer side: place an order (an order with its Products lines, each with notlar and
        // birlikteSatilanlar), read it back with its status, and see the store's products.
        site.MapPost("/api/siparis", async (HttpContext ctx) =>
        {
            var o = (await Body<JsonObject>(ctx))!;
            if ((int?)o["storeId"] != storeId) return Results.Json(new { message = "Mağaza yok" }, statusCode: 404);
            var lines = (JsonArray?)o["Products"] ?? new JsonArray();
            o.Remove("Products");
            var now = DateTime.UtcNow;
            lock (Gate)
            {
                long id = ++lastId;
                decimal total = Amount(o, "deliveryFee") + Amount(o, "bagFee") + Amount(o, "cargoFee");
                foreach (var line in lines.Select(l => l!.AsObject()))
                {
                    Stamp(line, ++lastId, id, now);
                    decimal notes = 0;
                    foreach (var n in ((JsonArray?)line["notlar"] ?? new JsonArray()).Select(n => n!.AsObject()))
                    {
                        Stamp(n, ++lastId, id, now);
                        n["siparisurunId"] = line["id"]!.DeepClone();
                        notes += Price(n);
                    }
                    foreach (var b in ((JsonArray?)line["birlikteSatilanlar"] ?? new JsonArray()).Select(b => b!.AsObject()))
                    {
                        Stamp(b, ++lastId, id, now);
                        b["ustId"] = line["id"]!.DeepClone();
                        total += Price(b);
                    }
                    line["notlarToplam"] = notes;
                    total += Price(line, notes);
                }
                o["orderId"] = id;
                o["restaurantName"] = account["StoreName"];
                o["status"] = 1;
                o["statusName"] = StatusNames[1];
                o["orderTotal"] = total;
                o["updatedAt"] = now;
                Orders[id] = o;
                Lines[id] = lines;
                return Results.Json(new { orderId = id });
            }
        });

        site.MapGet("/api/siparis/{id:long}", (long id) =>
        {
            lock (Gate)
            {
                if (!Orders.TryGetValue(id, out var o)) return Results.Json(new { message = "Sipariş yok" }, statusCode: 404);
                var copy = o.DeepClone().AsObject();
                copy["Products"] = Lines[id].DeepClone();
                return Results.Json(copy);
            }
        });

        site.MapGet("/api/magaza/{id:int}", (int id) =>
        {
            if (id != storeId) return Results.Json(new { message = "Mağaza yok" }, statusCode: 404);
            lock (Gate)
            {
                var products = new JsonArray();
                foreach (var (barcode, u) in Products)
                {
                    var p = u.DeepClone().AsObject();
                    p["Miktar"] = Stock.TryGetValue(barcode, out var q) ? q?.DeepClone() : 0;
                    products.Add(p);
                }
                return Results.Json(new JsonObject
                {
                    ["storeId"] = id, ["yogunluk"] = BusyLevel.TryGetValue(id, out var b) ? b : null, ["urunler"] = products,
                });
            }
        });
    }

    static int Store(HttpContext ctx) => (int)ctx.Items["store"]!;

    // The POS sends JSON labelled text/plain, so the body is read as JSON whatever its type.
    static async Task<T?> Body<T>(HttpContext ctx) => await JsonSerializer.DeserializeAsync<T>(ctx.Request.Body, Json);

    static decimal Amount(JsonObject o, string key) => (decimal?)o[key] ?? 0;

    // Sets and gives the row's tutar: quantity times price, plus the notes' total for an order line.
    static decimal Price(JsonObject row, decimal notes = 0)
    {
        decimal total = Amount(row, "miktar") * Amount(row, "fiyat") + notes;
        row["tutar"] = total;
        return total;
    }

    static void Stamp(JsonObject row, long id, long orderId, DateTime now)
    {
        row["id"] = id;
        row["siparisId"] = orderId;
        row["eklemeZamani"] = now;
    }
}
