// Stands in for the MySoft e-document API on its test host (edocumentapitest.mysoft.com.tr), as called by
// EFaturaUtil HttpMySoft: password sign-in, sending e-invoices, e-archive invoices, despatch and receipt
// advices (UBL in a base64 zip holding file.xml), their status, PDF and UBL downloads, the incoming invoice
// and outgoing despatch lists, accepting and denying incoming invoices, and the GIB account list.
// Accounts come from the "MySoft" settings section; documents are kept in memory. Incoming documents are
// those addressed to the caller's tax number, or placed by a test through POST /stub/incoming.
#nullable disable
using System.Globalization;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

public static class MySoft
{
    const string Host = "edocumentapitest.mysoft.com.tr";
    const string EFatura = "EFATURA", EArsiv = "EARSIVFATURA", Irsaliye = "IRSALIYE", Yanit = "YANIT";

    record Account(string UserName, string Password, string Identifier, string Name, string Alias, int Lifetime);

    class Doc
    {
        public int Id;
        public string Kind = "", Owner, Ettn = "", DocNo = "", Xml = "", Profile, TypeCode, SenderId, SenderName,
            ReceiverId, ReceiverName, PkAlias, GbAlias, Currency, RefDocNo, Status = "Gönderildi", DeclineReason;
        public DateTime DocDate, Created;
        public decimal LineExt, TaxExcl, TaxIncl, Rounding, Payable, Allowance, Tax, Rate = 1;
    }

    class Gib { public int Id; public string Identifier = "", Name = "", Alias = ""; public DateTime Updated; }

    public record SendReq(string invoiceTypeUblString, string despatchAdviceTypeUblString, string receiptAdviceTypeUblString,
        string eDocumentType, string prefix, string pkAlias, string gbAlias);
    public record ListReq(string startDate, string endDate, string pkAlias, bool isUseDocDate, int afterValue, int limit);
    public record GibReq(string identifierNumber, string gibAccountName, string alias);

    static readonly object Gate = new();
    static readonly List<Doc> Docs = new();
    static readonly List<Gib> Gibs = new();
    static readonly Dictionary<string, (Account Account, DateTime Until)> Tokens = new();
    static readonly Dictionary<string, int> Counters = new();
    static List<Account> Accounts = new();
    static int LastId;

    public static void Map(WebApplication app)
    {
        var lifetime = app.Configuration.GetValue("MySoft:TokenLifetimeSeconds", 3600);
        Accounts = app.Configuration.GetSection("MySoft:Accounts").GetChildren()
            .Select(a => new Account(a["UserName"] ?? "", a["Password"] ?? "", a["Identifier"] ?? "", a["Name"] ?? "",
                a["Alias"] ?? "urn:mail:defaultpk@" + a["UserName"], a.GetValue("TokenLifetimeSeconds", lifetime))).ToList();
        lock (Gate) foreach (var a in Accounts) AddGib(a.Identifier, a.Name, a.Alias);

        app.MapPost("/oauth/token", async (HttpContext c) =>
        {
            var form = c.Request.HasFormContentType ? await c.Request.ReadFormAsync() : null;
            string P(string k) => form?[k].FirstOrDefault();
            if (P("grant_type") != "password")
                return Results.Json(new { error = "unsupported_grant_type" }, statusCode: 400);
            var account = Accounts.FirstOrDefault(a => a.UserName == P("username") && a.Password == P("password"));
            if (account == null)
                return Results.Json(new { error = "invalid_grant", error_description = "Kullanıcı adı veya şifre hatalı" }, statusCode: 400);
            var token = Convert.ToHexString(RandomNumberGenerator.GetBytes(24));
            lock (Gate) Tokens[token] = (account, DateTime.UtcNow.AddSeconds(account.Lifetime));
            return Results.Json(new { access_token = token, token_type = "bearer", expires_in = account.Lifetime });
        }).RequireHost(Host);

        var api = app.MapGroup("/api").RequireHost(Host);
        api.MapPost("/InvoiceOutbox/invoiceOutboxWithUblXml", (HttpContext c, SendReq r) =>
            Send(c, r, r?.invoiceTypeUblString, r?.eDocumentType, "Invoice", "invoiceETTN"));
        api.MapPost("/DespatchOutbox/despatchOutboxWithUblXml", (HttpContext c, SendReq r) =>
            Send(c, r, r?.despatchAdviceTypeUblString, Irsaliye, "DespatchAdvice", "despatchETTN"));
        api.MapPost("/ReceiptOutbox/receiptOutboxWithUblXml", (HttpContext c, SendReq r) =>
            Send(c, r, r?.receiptAdviceTypeUblString, Yanit, "ReceiptAdvice", "receiptETTN"));

        api.MapGet("/InvoiceOutbox/getInvoiceOutboxStatus", (HttpContext c) => Status(c, "invoiceETTN", EFatura, EArsiv));
        api.MapGet("/DespatchOutbox/getDespatchOutboxStatus", (HttpContext c) => Status(c, "despatchETTN", Irsaliye));

        // PDF and UBL as a zip; the outgoing despatch UBL sits beside its PDF, as the incoming one does.
        foreach (var (path, inbox, despatch, pdf) in new[]
        {
            ("/InvoiceInbox/getInvoiceInboxPdfAsZip", true, false, true),
            ("/InvoiceOutbox/getInvoiceOutboxPdfAsZip", false, false, true),
            ("/InvoiceInbox/getInvoiceInboxUBLXMLAsZip", true, false, false),
            ("/InvoiceOutbox/getInvoiceOutboxXMLAsZip", false, false, false),
            ("/DespatchInbox/getDespatchInboxPdfAsZip", true, true, true),
            ("/DespatchOutbox/getDespatchOutboxPdfAsZip", false, true, true),
            ("/DespatchInbox/getDespatchInboxUBLXMLAsZip", true, true, false),
            ("/DespatchOutbox/getDespatchOutboxUBLXMLAsZip", false, true, false),
        })
            api.MapGet(path, (HttpContext c) => Download(c, inbox, despatch, pdf));

        api.MapGet("/InvoiceInbox/acceptInvoice", (HttpContext c) => Answer(c, true));
        api.MapGet("/InvoiceInbox/denyInvoice", (HttpContext c) => Answer(c, false));

        api.MapPost("/InvoiceInbox/getNewInvoiceInboxWithHeaderInfoList", (HttpContext c, ListReq r) =>
        {
            if (Caller(c) is not { } a) return Unauthorized();
            if (r == null) return Fail("İstek gövdesi boş", "400", status: 400);
            lock (Gate)
                return Page(Window(Docs.Where(d => d.Kind == EFatura && d.ReceiverId == a.Identifier
                    && (string.IsNullOrEmpty(r.pkAlias) || d.PkAlias == r.pkAlias)), r), d => d.Id, r.afterValue, r.limit,
                    d => new
                    {
                        id = d.Id, profile = d.Profile, invoiceStatusText = d.Status, invoiceType = d.TypeCode, ettn = d.Ettn,
                        docNo = d.DocNo, docDate = d.DocDate, pkAlias = d.PkAlias, gbAlias = d.GbAlias, vknTckn = d.SenderId,
                        accountName = d.SenderName, lineExtensionAmount = d.LineExt, taxExclusiveAmount = d.TaxExcl,
                        taxInclusiveAmount = d.TaxIncl, payableRoundingAmount = d.Rounding, payableAmount = d.Payable,
                        allowanceTotalAmount = d.Allowance, taxTotalTra = d.Tax, currencyCode = d.Currency,
                        currencyRate = d.Rate, createDate = d.Created.ToString("s")
                    });
        });
        api.MapPost("/DespatchOutbox/getDespatchOutboxWithHeaderInfoList", (HttpContext c, ListReq r) =>
        {
            if (Caller(c) is not { } a) return Unauthorized();
            if (r == null) return Fail("İstek gövdesi boş", "400", status: 400);
            lock (Gate)
                return Page(Window(Docs.Where(d => d.Kind == Irsaliye && d.Owner == a.UserName), r), d => d.Id,
                    r.afterValue, r.limit, d => new
                    {
                        id = d.Id, eDespatchType = d.TypeCode, despatchStatusText = d.Status, ettn = d.Ettn, docNo = d.DocNo,
                        docDate = d.DocDate, pkAlias = d.PkAlias, gbAlias = d.GbAlias, vknTckn = d.ReceiverId,
                        accountName = d.ReceiverName, lineExtensionAmount = d.LineExt, payableAmount = d.Payable,
                        createDate = d.Created.ToString("s")
                    });
        });

        api.MapGet("/GeneralCard/getGIBAccountChangedList", (HttpContext c) =>
        {
            if (Caller(c) is null) return Unauthorized();
            var since = ParseDate(c.Request.Query["startDate"]) ?? DateTime.MinValue;
            int.TryParse(c.Request.Query["afterValue"], out var after);
            int.TryParse(c.Request.Query["limit"], out var limit);
            lock (Gate)
                return Page(Gibs.Where(g => g.Updated >= since), g => g.Id, after, limit <= 0 ? 500 : limit, g => new
                {
                    id = g.Id, gibAccountName = g.Name, identifierNumber = g.Identifier, eInvoiceStartDate = g.Updated,
                    isPassive = false, lastUpdateDate = g.Updated,
                    gibAccountAliasList = new[] { new { id = g.Id, gibAccountId = g.Id, alias = g.Alias, aliasCreateDate = g.Updated } }
                });
        });

        // Stand-in only: a test places an incoming invoice or despatch (raw UBL in the body). It goes to the
        // account named by ?to=, else to whoever holds the receiver's tax number in the UBL.
        app.MapPost("/stub/incoming", async (HttpContext c) =>
        {
            var xml = await new StreamReader(c.Request.Body).ReadToEndAsync();
            Doc d;
            try { d = Read(XDocument.Parse(xml), null); }
            catch (Exception e) { return Fail(e.Message, "400", status: 400); }
            if (d.Kind is not (EFatura or Irsaliye)) return Fail("Invoice ya da DespatchAdvice bekleniyor", "400", status: 400);
            string to = c.Request.Query["to"];
            if (to != null)
            {
                if (Accounts.FirstOrDefault(a => a.UserName == to) is not { } a) return Fail("Hesap yok: " + to, "404", status: 404);
                d.ReceiverId = a.Identifier; d.PkAlias = a.Alias;
            }
            d.Xml = xml;
            lock (Gate) return Store(d, null, null, "ettn");
        }).RequireHost(Host);

        // Stand-in only: a test adds taxpayers to the GIB account list.
        app.MapPost("/stub/gibaccounts", (List<GibReq> list) =>
        {
            lock (Gate) foreach (var g in list ?? new()) AddGib(g.identifierNumber, g.gibAccountName, g.alias ?? "urn:mail:defaultpk@" + g.identifierNumber);
            return Results.Json(new { count = list?.Count ?? 0 });
        }).RequireHost(Host);
    }

    static void AddGib(string identifier, string name, string alias) =>
        Gibs.Add(new Gib { Id = Gibs.Count + 1, Identifier = identifier, Name = name, Alias = alias, Updated = DateTime.Now });

    static Account Caller(HttpContext c)
    {
        var h = c.Request.Headers.Authorization.ToString();
        if (!h.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)) return null;
        lock (Gate)
            return Tokens.TryGetValue(h[7..].Trim(), out var t) && t.Until > DateTime.UtcNow ? t.Account : null;
    }

    static IResult Ok(object data, int afterValue = 0) =>
        Results.Json(new { data, succeed = true, message = (string)null, errorCode = (string)null, afterValue });

    static IResult Fail(string message, string code, object data = null, int status = 200) =>
        Results.Json(new { data, succeed = false, message, errorCode = code, afterValue = 0 }, statusCode: status);

    static IResult Unauthorized() => Fail("Yetkisiz erişim: geçerli bir token gerekli", "401", status: 401);

    static IResult Send(HttpContext c, SendReq r, string ubl, string kind, string root, string ettnName)
    {
        if (Caller(c) is not { } a) return Unauthorized();
        if (root == "Invoice" && kind is not (EFatura or EArsiv)) return Fail("eDocumentType EFATURA ya da EARSIVFATURA olmalı", "400", status: 400);
        Doc d;
        try
        {
            using var zip = new ZipArchive(new MemoryStream(Convert.FromBase64String(ubl ?? "")));
            var entry = zip.GetEntry("file.xml") ?? throw new InvalidDataException("Zip içinde file.xml yok");
            using var reader = new StreamReader(entry.Open());
            var xml = reader.ReadToEnd();
            var x = XDocument.Parse(xml);
            if (x.Root.Name.LocalName != root) throw new InvalidDataException($"Belge {root} olmalı, gelen {x.Root.Name.LocalName}");
            d = Read(x, kind);
            d.Xml = xml;
        }
        catch (Exception e) { return Fail(e.Message, "400", status: 400); }
        d.PkAlias = r?.pkAlias;
        d.GbAlias = string.IsNullOrEmpty(r?.gbAlias) ? a.Alias : r.gbAlias;
        lock (Gate)
        {
            if (kind == Yanit && Docs.FirstOrDefault(o => o.Kind == Irsaliye && o.DocNo == d.RefDocNo && o.ReceiverId == a.Identifier) is { } despatch)
                despatch.Status = "Yanıtlandı";
            return Store(d, a, r?.prefix, ettnName);
        }
    }

    // Gives the document its ETTN (the UBL's UUID when it has one) and number, then keeps it. A sent prefix
    // always takes the next number of its series (the UBL's number is then a placeholder). Callers hold Gate.
    static IResult Store(Doc d, Account owner, string prefix, string ettnName)
    {
        var uuid = Guid.TryParse(d.Ettn, out var g) ? g.ToString() : Guid.NewGuid().ToString();
        if (Docs.Any(o => o.Ettn.Equals(uuid, StringComparison.OrdinalIgnoreCase)))
            return Fail("Bu ETTN ile daha önce belge alındı: " + uuid, "DUPLICATE");
        var series = Regex.IsMatch(prefix ?? "", "^[A-Z0-9]{3}$");
        if (series || !Regex.IsMatch(d.DocNo, "^[A-Z0-9]{3}[0-9]{13}$") || Docs.Any(o => o.DocNo == d.DocNo))
        {
            var p = series ? prefix
                : Regex.IsMatch(d.DocNo, "^[A-Z0-9]{3}") ? d.DocNo[..3]
                : d.Kind switch { EArsiv => "ARS", Irsaliye => "IRS", Yanit => "YNT", _ => "FTR" };
            var key = p + d.DocDate.Year;
            do d.DocNo = key + (Counters[key] = Counters.GetValueOrDefault(key) + 1).ToString("D9");
            while (Docs.Any(o => o.DocNo == d.DocNo));
        }
        d.Ettn = uuid; d.Id = ++LastId; d.Owner = owner?.UserName; d.Created = DateTime.Now;
        Docs.Add(d);
        return Ok(new Dictionary<string, string> { [ettnName] = d.Ettn, ["docNo"] = d.DocNo });
    }

    static XElement El(XElement e, params string[] path)
    {
        foreach (var n in path) e = e?.Elements().FirstOrDefault(x => x.Name.LocalName == n);
        return e;
    }

    static string V(XElement e, params string[] path) => El(e, path)?.Value.Trim();

    static decimal Num(XElement e, params string[] path) =>
        decimal.TryParse(V(e, path), NumberStyles.Number, CultureInfo.InvariantCulture, out var v) ? v : 0;

    static (string Id, string Name) Party(XElement root, string role)
    {
        var p = El(root, role, "Party");
        var id = p?.Elements().Where(x => x.Name.LocalName == "PartyIdentification").Select(x => El(x, "ID"))
            .FirstOrDefault(x => (string)x?.Attribute("schemeID") is "VKN" or "TCKN")?.Value.Trim();
        var name = V(p, "PartyName", "Name");
        if (string.IsNullOrEmpty(name)) name = $"{V(p, "Person", "FirstName")} {V(p, "Person", "FamilyName")}".Trim();
        return (id, name);
    }

    // Reads the header of a UBL invoice, despatch or receipt advice; kind null takes it from the root.
    static Doc Read(XDocument x, string kind)
    {
        var r = x.Root;
        kind ??= r.Name.LocalName switch { "Invoice" => EFatura, "DespatchAdvice" => Irsaliye, _ => r.Name.LocalName };
        var (from, to) = kind switch
        {
            Irsaliye => ("DespatchSupplierParty", "DeliveryCustomerParty"),
            Yanit => ("DeliveryCustomerParty", "DespatchSupplierParty"),
            _ => ("AccountingSupplierParty", "AccountingCustomerParty"),
        };
        var total = El(r, "LegalMonetaryTotal");
        var d = new Doc
        {
            Kind = kind, Ettn = V(r, "UUID") ?? "", DocNo = V(r, "ID") ?? "", Profile = V(r, "ProfileID"),
            TypeCode = V(r, "InvoiceTypeCode") ?? V(r, "DespatchAdviceTypeCode") ?? V(r, "ReceiptAdviceTypeCode"),
            DocDate = DateTime.TryParseExact(V(r, "IssueDate"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var dt) ? dt : DateTime.Today,
            Currency = V(r, "DocumentCurrencyCode") ?? "TRY", RefDocNo = V(r, "DespatchDocumentReference", "ID"),
            LineExt = Num(total, "LineExtensionAmount"), TaxExcl = Num(total, "TaxExclusiveAmount"),
            TaxIncl = Num(total, "TaxInclusiveAmount"), Rounding = Num(total, "PayableRoundingAmount"),
            Payable = Num(total, "PayableAmount"), Allowance = Num(total, "AllowanceTotalAmount"), Tax = Num(r, "TaxTotal", "TaxAmount"),
        };
        if (Num(r, "PricingExchangeRate", "CalculationRate") is var rate and > 0) d.Rate = rate;
        (d.SenderId, d.SenderName) = Party(r, from);
        (d.ReceiverId, d.ReceiverName) = Party(r, to);
        return d;
    }

    // The list windows come as the caller's short date (CStr of a midnight), the GIB list's start as yyyy-MM-dd.
    static DateTime? ParseDate(string s) =>
        DateTime.TryParseExact(s, new[] { "d.M.yyyy", "yyyy-MM-dd" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d : null;

    static IEnumerable<Doc> Window(IEnumerable<Doc> docs, ListReq r)
    {
        DateTime? from = ParseDate(r.startDate), to = ParseDate(r.endDate);
        return docs.Where(d => (r.isUseDocDate ? d.DocDate : d.Created) is var t && (from == null || t >= from) && (to == null || t <= to));
    }

    // Rows after the afterValue cursor, at most limit; afterValue comes back as the last row's id while more remain, else 0.
    static IResult Page<T>(IEnumerable<T> rows, Func<T, int> id, int after, int limit, Func<T, object> map)
    {
        var rest = rows.Where(x => id(x) > after).OrderBy(id).ToList();
        var page = rest.Take(limit <= 0 ? 100 : limit).ToList();
        return Ok(page.Select(map).ToList(), rest.Count > page.Count ? id(page[^1]) : 0);
    }

    static Doc Find(HttpContext c, Account a, string ettnName, bool inbox, params string[] kinds)
    {
        string ettn = c.Request.Query[ettnName];
        lock (Gate)
            return Docs.FirstOrDefault(d => kinds.Contains(d.Kind) && d.Ettn.Equals(ettn ?? "", StringComparison.OrdinalIgnoreCase)
                && (inbox ? d.ReceiverId == a.Identifier : d.Owner == a.UserName));
    }

    static IResult Status(HttpContext c, string ettnName, params string[] kinds)
    {
        if (Caller(c) is not { } a) return Unauthorized();
        if (Find(c, a, ettnName, false, kinds) is not { } d) return Fail("Belge bulunamadı", "404");
        var envelope = d.Kind == EArsiv ? 0 : 1300;
        return Ok(kinds[0] == Irsaliye
            ? new { id = d.Id, despatchETTN = d.Ettn, docNo = d.DocNo, despatchStatusText = d.Status, envelopeStatusCode = envelope,
                envelopeStatusText = envelope == 0 ? null : "Başarıyla tamamlandı", tryCount = 1 }
            : new { id = d.Id, invoiceETTN = d.Ettn, docNo = d.DocNo, invoiceStatusText = d.Status, declineReason = d.DeclineReason,
                envelopeStatusCode = envelope, envelopeStatusText = envelope == 0 ? null : "Başarıyla tamamlandı", tryCount = 1 } as object);
    }

    static IResult Download(HttpContext c, bool inbox, bool despatch, bool pdf)
    {
        if (Caller(c) is not { } a) return Unauthorized();
        var d = despatch ? Find(c, a, "despatchETTN", inbox, Irsaliye)
            : Find(c, a, "invoiceETTN", inbox, inbox ? new[] { EFatura } : new[] { EFatura, EArsiv });
        if (d == null) return Fail("Belge bulunamadı", "404");
        var bytes = pdf ? Pdf(d) : Encoding.UTF8.GetBytes(d.Xml);
        using var ms = new MemoryStream();
        using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
        using (var s = zip.CreateEntry(d.Ettn + (pdf ? ".pdf" : ".xml")).Open())
            s.Write(bytes);
        return Ok(ms.ToArray());
    }

    static IResult Answer(HttpContext c, bool accept)
    {
        if (Caller(c) is not { } a) return Unauthorized();
        if (Find(c, a, "invoiceETTN", true, EFatura) is not { } d) return Fail("Gelen fatura bulunamadı", "404", false);
        lock (Gate)
        {
            if (d.Status is "Kabul edildi" or "Reddedildi") return Fail("Fatura daha önce yanıtlanmış: " + d.Status, "409", false);
            d.Status = accept ? "Kabul edildi" : "Reddedildi";
            if (!accept) d.DeclineReason = c.Request.Query["rejectReason"];
        }
        return Ok(true);
    }

    // The stored document's header as a one-page PDF.
    static byte[] Pdf(Doc d) => global::Pdf.Page(new[]
    {
        $"{d.Kind} {d.DocNo}", $"ETTN: {d.Ettn}", $"Tarih: {d.DocDate:yyyy-MM-dd}", $"Gonderen: {d.SenderId} {d.SenderName}",
        $"Alici: {d.ReceiverId} {d.ReceiverName}", $"Tutar: {d.Payable.ToString(CultureInfo.InvariantCulture)} {d.Currency}", $"Durum: {d.Status}",
    });
}
