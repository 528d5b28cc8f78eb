// Stands in for the GAI e-invoice integrator's REST API as 007 HttpGai.vb calls it (hosts
// integration-test.gai.com.tr and integration.gai.com.tr): login with a JWT-style bearer token,
// outgoing invoices (CreateUbl, status, UBL, PDF), incoming invoices (new list, mark read, UBL, PDF,
// accept/reject) and the GIB registered-user list (CheckUser, CheckUserDetail, GetGibUserListFile).
// The account and the registered users come from the "Gai" configuration section. Tests place
// incoming invoices with POST /stub/incoming (UBL XML as the body).
#nullable enable
using System.Collections.Concurrent;
using System.Globalization;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Xml.Linq;

public static class Gai
{
    static readonly string[] Hosts = { "integration-test.gai.com.tr", "integration.gai.com.tr" };
    static readonly XNamespace Cac = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2";
    static readonly XNamespace Cbc = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2";
    static readonly byte[] Key = RandomNumberGenerator.GetBytes(32);
    static readonly ConcurrentDictionary<string, Doc> Outbox = new(StringComparer.OrdinalIgnoreCase);
    static readonly ConcurrentDictionary<string, Doc> Inbox = new(StringComparer.OrdinalIgnoreCase);
    static readonly ConcurrentDictionary<string, GibUser> Users = new();

    class Doc
    {
        public string Ettn = "", Xml = "", Status = "", Description = "", Envelope = "";
        public string? RefNo, Alias;
        public DateTime Created = DateTime.Now;
        public bool IsRead;
        public XElement Root => XDocument.Parse(Xml).Root!;
    }

    public class GibUser
    {
        public string Identifier { get; set; } = "";
        public string Title { get; set; } = "";
        public string Type { get; set; } = "";
        public string AccountType { get; set; } = "";
        public DateTime FirstCreationTime { get; set; }
        public List<GibAlias> Aliases { get; set; } = new();
    }

    public class GibAlias
    {
        public string Name { get; set; } = "";
        public string DocumentType { get; set; } = "Invoice";
        public DateTime CreationTime { get; set; }
        public DateTime? DeletionTime { get; set; }
        public bool Active => DeletionTime == null || DeletionTime > DateTime.Now;
    }

    public static void Map(WebApplication app)
    {
        var cfg = app.Configuration;
        foreach (var u in cfg.GetSection("Gai:Users").Get<List<GibUser>>() ?? new()) Users[u.Identifier] = u;

        app.MapPost("/api/IntegrationKullanici/Login", async (HttpRequest r) =>
        {
            var b = await Body(r);
            string? user = Str(b, "userName"), pass = Str(b, "password");
            if (string.IsNullOrEmpty(user) || user != cfg["Gai:UserName"] || pass != cfg["Gai:Password"])
                return Results.Json(new { jwtToken = (object?)null, refreshToken = (string?)null, message = "Kullanıcı adı veya şifre hatalı", status = false }, statusCode: 401);
            var exp = DateTimeOffset.Now.AddMinutes(int.TryParse(cfg["Gai:TokenMinutes"], out var m) ? m : 1440);
            return Results.Json(new { jwtToken = new { accessToken = Token(user, exp), expiration = exp }, refreshToken = (string?)null, message = "Giriş başarılı", status = true });
        }).RequireHost(Hosts);

        Post(app, "/api/IntegrationGidenFatura/CreateUbl", b =>
        {
            string xml;
            XElement root;
            try { xml = Encoding.UTF8.GetString(Convert.FromBase64String(Str(b, "ublXml") ?? "")); root = XDocument.Parse(xml).Root!; }
            catch (Exception e) when (e is FormatException || e is System.Xml.XmlException) { return Sent(false, "ublXml, base64 ile kodlanmış bir UBL XML olmalı: " + e.Message, null, null); }
            if (root.Name.LocalName != "Invoice") return Sent(false, "UBL bir Invoice belgesi değil", null, null);
            var ettn = Val(root, Cbc + "UUID") ?? Guid.NewGuid().ToString();
            var doc = new Doc { Ettn = ettn, RefNo = Str(b, "refNo"), Alias = Str(b, "alias"), Xml = xml, Status = "GONDERILDI", Description = "Fatura alıcıya iletildi", Envelope = Guid.NewGuid().ToString() };
            return Outbox.TryAdd(ettn, doc) ? Sent(true, "Fatura kaydedildi", ettn, doc.RefNo) : Sent(false, "Bu ETTN ile kayıtlı bir fatura var: " + ettn, null, doc.RefNo);
        });

        Post(app, "/api/IntegrationGidenFatura/GetOutboxInvoiceStatus", b =>
        {
            var ettns = Strs(b, "ettnList");
            var refs = Strs(b, "refNoList");
            var found = Outbox.Values.Where(d => ettns.Contains(d.Ettn, StringComparer.OrdinalIgnoreCase) || (d.RefNo != null && refs.Contains(d.RefNo)))
                .Select(d => new { ettn = d.Ettn, docNo = Val(d.Root, Cbc + "ID"), refNo = d.RefNo, status = d.Status, description = d.Description, envelopeIdentifier = d.Envelope }).ToList();
            return Resp(found.Count > 0, found.Count > 0 ? "" : "Fatura bulunamadı", found, found.Count);
        });

        Post(app, "/api/IntegrationGidenFatura/GetUblXmlOutboxInvoice", b => Ubl(Outbox, b));
        Post(app, "/api/IntegrationGelenFatura/GetUblXmlInboxInvoice", b => Ubl(Inbox, b));
        Post(app, "/api/IntegrationGelenFatura/DownloadInboxInvoice", b => Pdf(Inbox, b));
        Post(app, "/api/IntegrationGidenFatura/DownloadOutboxInvoice", b => Pdf(Outbox, b));

        Post(app, "/api/IntegrationGelenFatura/GetAllNewInboxInvoice", b =>
        {
            var list = Inbox.Values.Where(d => !d.IsRead).OrderBy(d => d.Created).Select(Datum).ToList();
            return Resp(true, "", list, list.Count);
        });

        Post(app, "/api/IntegrationGelenFatura/IsMarkReadInvoice", b =>
        {
            var isRead = Get(b, "isRead").ValueKind != JsonValueKind.False;
            var marked = new List<string>();
            foreach (var e in Strs(b, "ettnList"))
                if (Inbox.TryGetValue(e, out var d)) { d.IsRead = isRead; marked.Add(d.Ettn); }
            return Resp(marked.Count > 0, marked.Count > 0 ? "" : "Fatura bulunamadı", marked, marked.Count);
        });

        Post(app, "/api/IntegrationGelenFatura/SendInvoiceResponse", b =>
        {
            var ettn = Str(b, "ettn");
            var status = Str(b, "status")?.ToUpperInvariant();
            if (status is not ("KABUL" or "RED")) return Resp(false, "Yanıt KABUL ya da RED olmalı", null);
            if (ettn == null || !Inbox.TryGetValue(ettn, out var d)) return Resp(false, "Fatura bulunamadı: " + ettn, null);
            lock (d)
            {
                if (d.Status != "YENI") return Resp(false, "Faturaya daha önce yanıt verilmiş: " + d.Status, null);
                d.Status = status;
                d.Description = status == "KABUL" ? "Fatura kabul edildi" : "Fatura reddedildi";
            }
            return Resp(true, d.Description, d.Ettn);
        });

        Post(app, "/api/IntegrationGibKullaniciListe/CheckUser", b => Resp(true, "", FindAlias(b) != null));

        Post(app, "/api/IntegrationGibKullaniciListe/CheckUserDetail", b =>
        {
            var (u, a) = FindAlias(b) ?? default;
            if (u == null) return Resp(false, "Kayıtlı kullanıcı bulunamadı: " + Str(b, "identifier"), null);
            return Resp(true, "", new
            {
                identifier = u.Identifier, alias = a.Name, aliasType = a.DocumentType, title = u.Title, type = u.Type, accountType = u.AccountType,
                firstCreationTime = u.FirstCreationTime, aliasCreationTime = a.CreationTime, aliasDeletionTime = a.DeletionTime ?? default
            }, 1);
        });

        Post(app, "/api/IntegrationGibKullaniciListe/GetGibUserListFile", b =>
        {
            static bool IsInvoice(GibAlias a) => string.Equals(a.DocumentType, "Invoice", StringComparison.OrdinalIgnoreCase);
            var users = Users.Values.Where(u => u.Aliases.Any(IsInvoice)).OrderBy(u => u.Identifier).ToList();
            var xml = new XDocument(new XElement("UserList", users.Select(u => new XElement("User",
                new XElement("Identifier", u.Identifier), new XElement("Title", u.Title), new XElement("Type", u.Type),
                new XElement("FirstCreationTime", u.FirstCreationTime), new XElement("AccountType", u.AccountType),
                new XElement("Documents", new XElement("Document", new XAttribute("type", "Invoice"),
                    u.Aliases.Where(IsInvoice).OrderByDescending(a => a.Active).Select(a => new XElement("Alias",
                        new XElement("Name", a.Name), new XElement("CreationTime", a.CreationTime),
                        a.DeletionTime == null ? null : new XElement("DeletionTime", a.DeletionTime.Value)))))))));
            using var ms = new MemoryStream();
            using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
            using (var w = new StreamWriter(zip.CreateEntry("newUserPkList.xml").Open(), new UTF8Encoding(true)))
                xml.Save(w);
            return Resp(true, "", Convert.ToBase64String(ms.ToArray()), users.Count);
        });

        app.MapPost("/stub/incoming", async (HttpRequest r) =>
        {
            var xml = await new StreamReader(r.Body, Encoding.UTF8).ReadToEndAsync();
            XElement root;
            try { root = XDocument.Parse(xml).Root!; }
            catch (System.Xml.XmlException e) { return Results.BadRequest(e.Message); }
            var ettn = Val(root, Cbc + "UUID") ?? Guid.NewGuid().ToString();
            Inbox[ettn] = new Doc { Ettn = ettn, Xml = xml, Status = "YENI", Description = "Yeni gelen fatura", Envelope = Guid.NewGuid().ToString() };
            return Results.Json(new { ettn });
        }).RequireHost(Hosts);
    }

    static void Post(WebApplication app, string path, Func<JsonElement, object> handle) =>
        app.MapPost(path, async (HttpRequest r) => Authorized(r)
            ? Results.Json(handle(await Body(r)))
            : Results.Json(Resp(false, "Yetkisiz: geçerli bir token gerekli", null), statusCode: 401)).RequireHost(Hosts);

    static object Resp(bool ok, string message, object? data, int total = 0) =>
        new { totalCount = total, status = ok, message, exceptionMessage = (string?)null, data };

    static object Sent(bool ok, string message, string? id, string? refNo) =>
        new { status = ok, message, exceptionMessage = (string?)null, id, refNo };

    static object Ubl(ConcurrentDictionary<string, Doc> box, JsonElement b)
    {
        var ettn = Str(b, "ettn");
        return ettn != null && box.TryGetValue(ettn, out var d)
            ? Resp(true, "", Convert.ToBase64String(Encoding.UTF8.GetBytes(d.Xml)), 1)
            : Resp(false, "Fatura bulunamadı: " + ettn, null);
    }

    static object Pdf(ConcurrentDictionary<string, Doc> box, JsonElement b)
    {
        var ettns = Strs(b, "ettnList");
        var missing = ettns.Where(e => !box.ContainsKey(e)).ToList();
        if (ettns.Count == 0 || missing.Count > 0) return Resp(false, "Fatura bulunamadı: " + string.Join(", ", missing), null);
        var lines = new List<string>();
        foreach (var e in ettns)
        {
            var r = box[e].Root;
            var m = r.Element(Cac + "LegalMonetaryTotal");
            lines.AddRange(new[] {
                "FATURA " + Val(r, Cbc + "ID"), "ETTN: " + box[e].Ettn, "Tarih: " + Val(r, Cbc + "IssueDate"),
                "Senaryo: " + Val(r, Cbc + "ProfileID") + " / " + Val(r, Cbc + "InvoiceTypeCode"),
                "Gonderen: " + PartyName(r, "AccountingSupplierParty") + " (" + PartyId(r, "AccountingSupplierParty") + ")",
                "Alici: " + PartyName(r, "AccountingCustomerParty") + " (" + PartyId(r, "AccountingCustomerParty") + ")",
                "Vergi Haric Tutar: " + Val(m, Cbc + "TaxExclusiveAmount"), "Vergi Toplami: " + Val(r.Element(Cac + "TaxTotal"), Cbc + "TaxAmount"),
                "Odenecek Tutar: " + Val(m, Cbc + "PayableAmount") + " " + Val(r, Cbc + "DocumentCurrencyCode"), "" });
        }
        return Resp(true, "", Convert.ToBase64String(global::Pdf.Page(lines)), ettns.Count);
    }


    static object Datum(Doc d)
    {
        var r = d.Root;
        var m = r.Element(Cac + "LegalMonetaryTotal");
        var subs = r.Elements(Cac + "TaxTotal").SelectMany(t => t.Elements(Cac + "TaxSubtotal")).ToList();
        decimal Tax(decimal? rate) => subs.Where(s => rate == null ? !new decimal[] { 20, 18, 10, 9, 8, 1 }.Contains(Dec(s, Cbc + "Percent")) : Dec(s, Cbc + "Percent") == rate)
            .Sum(s => Dec(s, Cbc + "TaxAmount"));
        return new
        {
            docNo = Val(r, Cbc + "ID"), ettn = d.Ettn, accountName = PartyName(r, "AccountingSupplierParty"), identifier = PartyId(r, "AccountingSupplierParty"),
            docStatus = d.Status, docDate = DateTime.TryParse(Val(r, Cbc + "IssueDate"), CultureInfo.InvariantCulture, out var dd) ? dd : default, createDate = d.Created,
            taxTotal = r.Elements(Cac + "TaxTotal").Sum(t => Dec(t, Cbc + "TaxAmount")), tax20 = Tax(20), tax18 = Tax(18), tax10 = Tax(10), tax9 = Tax(9), tax8 = Tax(8), tax1 = Tax(1), taxOther = Tax(null),
            totalDiscount = Dec(m, Cbc + "AllowanceTotalAmount"), totalCharge = Dec(m, Cbc + "ChargeTotalAmount"), payableAmount = Dec(m, Cbc + "PayableAmount"),
            taxExclusiveAmount = Dec(m, Cbc + "TaxExclusiveAmount"), currencyRate = Dec(r.Element(Cac + "PricingExchangeRate"), Cbc + "CalculationRate"),
            profile = Val(r, Cbc + "ProfileID"), invoiceType = Val(r, Cbc + "InvoiceTypeCode"), currencyCode = Val(r, Cbc + "DocumentCurrencyCode"),
            ublXml = (string?)null, isRead = d.IsRead, refNo = d.RefNo,
            despatchList = r.Elements(Cac + "DespatchDocumentReference").Select(x => new
            { waybillNo = Val(x, Cbc + "ID"), waybillDate = DateTime.TryParse(Val(x, Cbc + "IssueDate"), CultureInfo.InvariantCulture, out var wd) ? wd : default }).ToList()
        };
    }

    static (GibUser u, GibAlias a)? FindAlias(JsonElement b)
    {
        var id = Str(b, "identifier");
        var type = Str(b, "documentType");
        if (id == null || !Users.TryGetValue(id, out var u)) return null;
        var a = u.Aliases.FirstOrDefault(a => a.Active && (type == null || string.Equals(a.DocumentType, type, StringComparison.OrdinalIgnoreCase)));
        return a == null ? null : (u, a);
    }

    static XElement? Party(XElement r, string role) => r.Element(Cac + role)?.Element(Cac + "Party");
    static string? PartyId(XElement r, string role) => Party(r, role)?.Elements(Cac + "PartyIdentification").Select(p => p.Element(Cbc + "ID"))
        .FirstOrDefault(i => (string?)i?.Attribute("schemeID") is "VKN" or "TCKN")?.Value;
    static string? PartyName(XElement r, string role)
    {
        var p = Party(r, role);
        var person = p?.Element(Cac + "Person");
        return Val(p?.Element(Cac + "PartyName"), Cbc + "Name") ?? (person == null ? null : Val(person, Cbc + "FirstName") + " " + Val(person, Cbc + "FamilyName"));
    }

    static string? Val(XElement? e, XName name) => e?.Element(name)?.Value.Trim();
    static decimal Dec(XElement? e, XName name) => decimal.TryParse(Val(e, name), NumberStyles.Number, CultureInfo.InvariantCulture, out var v) ? v : 0;

    static string Token(string user, DateTimeOffset exp)
    {
        static string B64(byte[] x) => Convert.ToBase64String(x).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        var body = B64(Encoding.UTF8.GetBytes("{\"alg\":\"HS256\",\"typ\":\"JWT\"}")) + "." + B64(JsonSerializer.SerializeToUtf8Bytes(new { sub = user, exp = exp.ToUnixTimeSeconds() }));
        return body + "." + B64(HMACSHA256.HashData(Key, Encoding.ASCII.GetBytes(body)));
    }

    static bool Authorized(HttpRequest r)
    {
        var h = r.Headers.Authorization.ToString();
        if (!h.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)) return false;
        var parts = h[7..].Trim().Split('.');
        if (parts.Length != 3) return false;
        static byte[] Un(string s) => Convert.FromBase64String(s.Replace('-', '+').Replace('_', '/').PadRight(s.Length + (4 - s.Length % 4) % 4, '='));
        try
        {
            if (!CryptographicOperations.FixedTimeEquals(Un(parts[2]), HMACSHA256.HashData(Key, Encoding.ASCII.GetBytes(parts[0] + "." + parts[1])))) return false;
            using var payload = JsonDocument.Parse(Un(parts[1]));
            return payload.RootElement.GetProperty("exp").GetInt64() > DateTimeOffset.Now.ToUnixTimeSeconds();
        }
        catch (FormatException) { return false; }
    }

    static async Task<JsonElement> Body(HttpRequest r)
    {
        try { using var d = await JsonDocument.ParseAsync(r.Body); return d.RootElement.Clone(); }
        catch (JsonException) { return default; }
    }

    // Request names as HttpGai's request classes write them: a list is an array of strings, one value a string.
    static JsonElement Get(JsonElement o, string name) =>
        o.ValueKind == JsonValueKind.Object && o.TryGetProperty(name, out var v) ? v : default;

    static List<string> Strs(JsonElement o, string name) =>
        Get(o, name) is { ValueKind: JsonValueKind.Array } v ? v.EnumerateArray().Select(e => e.GetString()!).ToList() : new List<string>();

    static string? Str(JsonElement o, string name) => Get(o, name) is { ValueKind: JsonValueKind.String } v ? v.GetString() : null;
}
