// Stand-in for the Super e-document integrator's REST services (the hosts that 007 HttpSuper.vb calls,
// test and live names): token, GIB user list, e-invoice, e-archive and e-receipt, e-bill (echeck),
// e-despatch with receipt advices, producer receipts, and the dealer About page.
// It checks the account in the "Super" section of appsettings.json, issues bearer tokens, keeps every
// sent document in memory under a new 16-character document id and its UUID, and answers the
// status, get and list calls from what it keeps. Stand-in only: POST /stub/incoming places a document
// addressed to an account.
#nullable disable
using System.Globalization;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Xml.Linq;

public static class Super
{
    public class SuperAlias
    {
        public string DocumentType { get; set; } = "Invoice";
        public string AliasType { get; set; } = "PK";
        public string Name { get; set; }
        public DateTime CreationTime { get; set; }
        public DateTime? DeletionTime { get; set; }
    }

    public class SuperUser
    {
        public string Identifier { get; set; }
        public string Title { get; set; }
        public string Type { get; set; } = "Ozel";
        public string AccountType { get; set; } = "Ozel";
        public DateTime FirstCreationTime { get; set; }
        public List<SuperAlias> Aliases { get; set; } = new();
    }

    class Session { public string EMail, Identity, Title, Alias; }

    class Doc
    {
        public string Kind, Id, Uuid, Envelope, Owner, SenderId, SenderTitle, SenderAlias, ReceiverId, ReceiverTitle, ReceiverAlias,
            Profile, TypeCode, Currency, Erp, Status = "Accepted", Description, Reply, ReplyUuid, RefId;
        public DateTime Created, Issue;
        public DateTime? ReplyDate;
        public decimal Payable, Tax, LineExt, TaxExc, TaxInc, Allowance;
        public int Seq, Lines;
        public bool Read, Online;
        public byte[] Xml;
    }

    record AuthReq(string clientType, string eMail, string password, string customerIdentity);
    record UserListReq(string userType, string aliasType);
    record IsUserReq(string identifier, string aliasType, string alias);
    record InvoiceSendReq(string senderGbAlias, string receiverPkAlias, string erpReferenceId, string invoiceIdPrefix, string invoiceData);
    record ArchiveSendReq(string invoiceData, bool isOnlineSale, bool includeDocumentData, string invoiceIdPrefix, string erpReferenceId, string sendingType);
    record DocSendReq(string erpReferenceId, string documentIdPrefix, string documentData);
    record DespatchSendReq(string senderGbAlias, string receiverPkAlias, string erpReferenceId, string despatchAdviceIdPrefix, string despatchAdviceData);
    record ListReq(string filterDateType, DateTimeOffset startDate, DateTimeOffset endDate, string outgoingInvoiceStatus, string incomingInvoiceStatus,
        string outgoingDespatchAdviceStatus, string incomingDespatchAdviceStatus, string documentDirection);
    record GetReq(string outputType, string uuidType, string uuid, string documentDirection, bool includeInvoiceBinaryData,
        bool includeDespatchAdviceBinaryData, bool compressedBinaryData);
    record ArchiveGetReq(string invoiceNumber, string invoiceUUID, string outputType, bool includeInvoiceBinaryData, bool compressedBinaryData);
    record ProducerGetReq(string documentId, string documentUuid, string outputType, bool includeDocumentBinaryData, bool compressedBinaryData);
    record StatusReq(List<string> uuidList, string uuidType, string documentDirection, string uuid);
    record ReplyReq(string invoiceUUID, string responseType, string responseMessage, string refDespatchAdviceUUID, string rejectReason);
    record ReceiptAdviceReq(string erpReferenceId, string receiptAdviceData);
    record IncomingReq(string kind, string xml);

    static readonly JsonSerializerOptions Opts = new() { PropertyNameCaseInsensitive = true };
    static readonly object Gate = new();
    static readonly List<Doc> Docs = new();
    static readonly Dictionary<string, Session> Tokens = new();
    static List<SuperUser> Users = new();
    static int _seq;
    static IConfiguration Cfg;

    static readonly string[] Statuses = { "Success", "Accepted", "Approved", "Rejected", "PartiallyApproved", "NotFound",
        "InputValidationFailed", "InvalidSender", "InvalidReceiver", "DuplicateUUID", "DuplicateID", "Unauthorized", "Error" };
    static readonly Dictionary<string, string> Prefixes = new() { ["Invoice"] = "FTR", ["EArchive"] = "ARS", ["EReceipt"] = "FIS",
        ["Check"] = "ADS", ["Despatch"] = "IRS", ["Producer"] = "MST", ["ReceiptAdvice"] = "YNT" };

    static string[] H(string name) => new[] { name + ".superentegrator.com", name + "test.superentegrator.com" };
    static int En(string status) => Array.IndexOf(Statuses, status);
    static string Trace() => Guid.NewGuid().ToString("N");
    static string C(string s) => s?.Trim().ToUpperInvariant();

    public static void Map(WebApplication app)
    {
        Cfg = app.Configuration;
        Users = Cfg.GetSection("Super:Users").Get<List<SuperUser>>() ?? new();

        // token
        app.MapPost("/Auth/AccessToken", async (HttpContext c) =>
        {
            var r = await Read<AuthReq>(c);
            var s = Cfg.GetSection("Super");
            if (r == null || string.IsNullOrEmpty(s["Password"]) || !string.Equals(r.eMail?.Trim(), s["EMail"], StringComparison.OrdinalIgnoreCase) || r.password != s["Password"]
                || (!string.IsNullOrEmpty(r.customerIdentity) && r.customerIdentity.Trim() != s["Identity"]))
                return Results.Json(new { isSuccessed = false, accessToken = (string)null, resultMessageCode = "InvalidUserNameOrPassword" }, Opts, statusCode: 401);
            var token = Convert.ToHexString(RandomNumberGenerator.GetBytes(24));
            lock (Gate) Tokens[token] = new Session { EMail = s["EMail"], Identity = s["Identity"], Title = s["Title"], Alias = s["Alias"] };
            return Results.Json(new
            {
                isSuccessed = true, accessToken = token, resultMessageCode = "Success",
                customers = new[] { new { identity = s["Identity"], title = s["Title"] } },
                userInfo = new { name = s["EMail"], surname = "", loggedCustomerIdentity = s["Identity"], loggedCustomerTitle = s["Title"] }
            }, Opts);
        }).RequireHost(H("authrestapi"));

        // GIB user list
        var gib = H("gibuserlistrestapi");
        Api<UserListReq>(app, gib, "/v1/UserList/UserList", (s, r) =>
        {
            var type = DocType(r.userType);
            var users = Users.Where(u => u.Aliases.Any(a => Is(a, type, r.aliasType))).ToList();
            var xml = new XElement("UserList", users.Select(u => new XElement("User",
                new XElement("Identifier", u.Identifier), new XElement("Title", u.Title), new XElement("Type", u.Type),
                new XElement("FirstCreationTime", u.FirstCreationTime), new XElement("AccountType", u.AccountType),
                new XElement("Documents", new XElement("Document", new XAttribute("type", type),
                    u.Aliases.Where(a => Is(a, type, r.aliasType)).Select(a => new XElement("Alias", new XElement("Name", a.Name),
                        new XElement("CreationTime", a.CreationTime), a.DeletionTime == null ? null : new XElement("DeletionTime", a.DeletionTime))))))));
            return new { status = "Success", statusDescription = users.Count + " kullanıcı", userListData = Encoding.UTF8.GetBytes(xml.ToString()), traceId = Trace() };
        });
        Api<IsUserReq>(app, gib, "/v1/UserList/IsEInvoiceUser", (s, r) => new
        {
            isEInvoiceUser = Users.Any(u => u.Identifier == r.identifier?.Trim() && u.Aliases.Any(a => Is(a, "Invoice", r.aliasType)
                && a.DeletionTime == null && (string.IsNullOrEmpty(r.alias) || a.Name == r.alias))),
            status = "Success", statusDescription = (string)null, traceId = Trace()
        });

        // e-invoice
        var einv = H("einvoicerestapi");
        Api<InvoiceSendReq>(app, einv, "/v1/Document/SendInvoice", (s, r) =>
            SendResult(Store(s, "Invoice", r.invoiceData, r.invoiceIdPrefix, r.receiverPkAlias, r.senderGbAlias, r.erpReferenceId)));
        Api<GetReq>(app, einv, "/v1/Document/GetInvoice", (s, r) =>
        {
            var d = Find(s, "Invoice", r.documentDirection, r.uuid);
            if (d == null) return NotFound();
            var data = r.includeInvoiceBinaryData ? Output(d, r.outputType, r.compressedBinaryData) : null;
            if (r.includeInvoiceBinaryData && data == null) return BadType(r.outputType);
            return new { invoices = new[] { Invoice(d) }, outputDatas = data == null ? null : new[] { data }, status = "Success", statusDescription = (string)null, traceId = Trace() };
        });
        Api<ListReq>(app, einv, "/v1/Document/GetInvoiceList", (s, r) => new
        {
            invoiceList = List(s, "Invoice", r, r.outgoingInvoiceStatus, r.incomingInvoiceStatus).Select(Invoice).ToList(),
            status = "Success", statusEnumValue = En("Success"), statusDescription = (string)null, traceId = Trace()
        });
        Api<StatusReq>(app, einv, "/v1/Document/GetInvoiceListStatus", (s, r) => Statuses_(s, new[] { "Invoice" }, r));
        Api<ReplyReq>(app, einv, "/v1/Document/SendInvoiceResponse", (s, r) =>
        {
            var accept = string.Equals(r.responseType, "Accept", StringComparison.OrdinalIgnoreCase);
            if (!accept && !string.Equals(r.responseType, "Reject", StringComparison.OrdinalIgnoreCase))
                return Fail("InputValidationFailed", "responseType Accept ya da Reject olmalıdır");
            // Any incoming invoice can be answered here, whatever its profile and however long ago
            // it arrived. Under the GIB e-invoice rules that this service follows, only a
            // commercial (TICARIFATURA) invoice takes an accept or reject answer, and only within
            // eight days of receipt.
            var d = Find(s, "Invoice", "Incoming", r.invoiceUUID);
            if (d == null) return NotFound();
            if (d.Reply != null) return Fail("Error", "Faturaya daha önce yanıt verilmiş: " + d.Reply);
            Answer(d, accept ? "KABUL" : "RED", accept ? "Approved" : "Rejected", r.responseMessage);
            return new { status = "Success", statusDescription = d.Status, traceId = Trace() };
        });

        // e-archive and e-receipt
        var arc = H("earchiveinvoicerestapi");
        Api<ArchiveSendReq>(app, arc, "/v1/Document/SendDocument", (s, r) =>
            SendResult(Store(s, "EArchive", r.invoiceData, r.invoiceIdPrefix, null, null, r.erpReferenceId, r.isOnlineSale)));
        Api<ArchiveSendReq>(app, arc, "/v1/Document/SendEReceipt", (s, r) =>
            SendResult(Store(s, "EReceipt", r.invoiceData, r.invoiceIdPrefix, null, null, r.erpReferenceId, r.isOnlineSale)));
        Api<ArchiveGetReq>(app, arc, "/v1/Document/GetDocument", (s, r) =>
        {
            var d = Find(s, "EArchive", "Outgoing", r.invoiceUUID ?? r.invoiceNumber) ?? Find(s, "EReceipt", "Outgoing", r.invoiceUUID ?? r.invoiceNumber);
            if (d == null) return NotFound();
            var data = r.includeInvoiceBinaryData ? Output(d, r.outputType, r.compressedBinaryData) : null;
            if (r.includeInvoiceBinaryData && data == null) return BadType(r.outputType);
            return new
            {
                earchiveInvoice = new
                {
                    id = d.Seq, invoiceUUID = d.Uuid, profileId = d.Profile, documentId = d.Id, createAt = d.Created, issueDate = d.Issue.Date,
                    issueTime = d.Issue, documentType = d.TypeCode, documentCurrencyCode = d.Currency, supplierId = d.SenderId,
                    supplierTitle = d.SenderTitle, customerId = d.ReceiverId, customerTitle = d.ReceiverTitle, taxTotal = d.Tax,
                    lineExtensionAmount = d.LineExt, taxIncAmount = d.TaxInc, taxExcAmount = d.TaxExc, allowanceTotalAmount = d.Allowance,
                    payableAmount = d.Payable, lineCount = d.Lines, status = d.Status, statusEnumValue = En(d.Status),
                    statusDescription = d.Description, isOnlineSale = d.Online ? 1 : 0, erpReferenceId = d.Erp
                },
                data, status = "Success", statusEnumValue = En("Success"), statusDescription = (string)null, traceId = Trace()
            };
        });
        Api<StatusReq>(app, arc, "/v1/Document/GetInvoiceListStatus", (s, r) => Statuses_(s, new[] { "EArchive", "EReceipt" }, r with { documentDirection = "Outgoing" }));

        // e-bill
        Api<DocSendReq>(app, H("echeckrestapi"), "/v1/Document/SendDocument", (s, r) =>
        {
            var (d, st, desc) = Store(s, "Check", r.documentData, r.documentIdPrefix, null, null, r.erpReferenceId);
            var ok = d != null;
            return new
            {
                documentId = d?.Id, documentUuid = d?.Uuid, status = st, statusEnumValue = En(st), statusDetails = desc, documentUrl = (string)null,
                envelopeUUID = d?.Envelope, isSuccess = ok, resultMessage = ok ? "Belge alındı" : desc, traceId = Trace(), description = desc,
                statusDescription = ok ? "" : desc, errorMessage = ok ? "" : desc, isAdded = ok, isUpdated = false, isDeleted = false,
                isApproved = ok, completed = ok
            };
        });

        // e-despatch
        var desp = H("edespatchinvoicerestapi");
        Api<DespatchSendReq>(app, desp, "/v1/Document/SendDespatchAdvice", (s, r) =>
        {
            var (d, st, desc) = Store(s, "Despatch", r.despatchAdviceData, r.despatchAdviceIdPrefix, r.receiverPkAlias, r.senderGbAlias, r.erpReferenceId);
            return new
            {
                despatchAdviceId = d?.Id, despatchAdviceUUID = d?.Uuid, envelopeUUID = d?.Envelope, senderGbAlias = d?.SenderAlias,
                receiverPkAlias = d?.ReceiverAlias, status = st, statusDescription = desc, statusDetails = desc, traceId = Trace(), documentUrl = (string)null
            };
        });
        Api<ListReq>(app, desp, "/v1/Document/GetDespatchAdviceList", (s, r) => new
        {
            despatchAdviceList = List(s, "Despatch", r, r.outgoingDespatchAdviceStatus, r.incomingDespatchAdviceStatus).Select(Despatch).ToList(),
            status = "Success", statusEnumValue = En("Success"), statusDescription = (string)null, traceId = Trace()
        });
        Api<GetReq>(app, desp, "/v1/Document/GetDespatchAdvice", (s, r) =>
        {
            var d = Find(s, "Despatch", r.documentDirection, r.uuid);
            if (d == null) return NotFound();
            var data = r.includeDespatchAdviceBinaryData ? Output(d, r.outputType, r.compressedBinaryData) : null;
            if (r.includeDespatchAdviceBinaryData && data == null) return BadType(r.outputType);
            return new { despatchAdvices = new[] { Despatch(d) }, outputDatas = data == null ? null : new[] { data }, status = "Success",
                statusEnumValue = En("Success"), statusDescription = (string)null, traceId = Trace() };
        });
        Api<StatusReq>(app, desp, "/v1/Document/GetDespatchAdviceStatus", (s, r) =>
        {
            var d = Find(s, "Despatch", r.documentDirection, r.uuid);
            if (d == null) return NotFound();
            return new
            {
                status = "Success", statusDescription = (string)null, traceId = Trace(),
                despatchAdviceStatuses = new[] { new { despatchAdviceUUID = d.Uuid, despatchAdviceID = d.Id, envelopeUUID = d.Envelope, status = d.Status,
                    statusDescription = d.Description, gibStatus = (string)null, gibStatusMessage = (string)null, erpRecievedStatus = (string)null,
                    erpStatus = (string)null, isRead = d.Read } }
            };
        });
        Api<ReplyReq>(app, desp, "/v1/Document/AcceptDespatchAdvice", (s, r) => DespatchReply(s, r.refDespatchAdviceUUID, "KABUL", "Approved", null, null));
        Api<ReplyReq>(app, desp, "/v1/Document/RejectDespatchAdvice", (s, r) => DespatchReply(s, r.refDespatchAdviceUUID, "RED", "Rejected", r.rejectReason, null));
        Api<ReceiptAdviceReq>(app, desp, "/v1/Document/SendReceiptAdvice", (s, r) =>
        {
            XElement root;
            byte[] xml;
            try { xml = Convert.FromBase64String(r.receiptAdviceData ?? ""); root = XDocument.Load(new MemoryStream(xml)).Root; }
            catch (Exception e) when (e is FormatException or System.Xml.XmlException) { return Fail("InputValidationFailed", e.Message); }
            var reference = El(root.Descendants().FirstOrDefault(e => e.Name.LocalName == "DespatchDocumentReference"), "ID")?.Value.Trim();
            // a line that turns quantity back (rejected or short) makes the receipt a partial acceptance
            var partial = root.Descendants().Where(e => e.Name.LocalName is "RejectedQuantity" or "ShortQuantity")
                .Any(e => decimal.TryParse((El(e, "Quantity") ?? e).Value.Replace(',', '.'), NumberStyles.Number, CultureInfo.InvariantCulture, out var q) && q > 0);
            var uuid = root.Descendants().FirstOrDefault(e => e.Name.LocalName == "UUID")?.Value.Trim();
            return DespatchReply(s, reference, partial ? "KISMIKABUL" : "KABUL", partial ? "PartiallyApproved" : "Approved", null, uuid,
                xml, r.erpReferenceId);
        });

        // producer receipts
        var prod = H("eproducersreceiptrestapi");
        Api<DocSendReq>(app, prod, "/v1/Document/SendDocument", (s, r) =>
        {
            var (d, st, desc) = Store(s, "Producer", r.documentData, r.documentIdPrefix, null, null, r.erpReferenceId);
            return new { documentId = d?.Id, documentUuid = d?.Uuid, status = st, statusDescription = desc, statusDetails = desc, traceId = Trace() };
        });
        Api<ProducerGetReq>(app, prod, "/v1/Document/GetDocument", (s, r) =>
        {
            var d = Find(s, "Producer", "Outgoing", r.documentUuid ?? r.documentId);
            if (d == null) return new { Status = "NotFound", StatusEnumValue = (long)En("NotFound"), StatusDescription = "Belge bulunamadı", TraceId = Trace() };
            var data = r.includeDocumentBinaryData ? Output(d, r.outputType, r.compressedBinaryData) : null;
            if (r.includeDocumentBinaryData && data == null) return BadType(r.outputType);
            long L(decimal v) => (long)Math.Round(v, MidpointRounding.AwayFromZero);
            return new
            {
                EProducersReceipt = new
                {
                    Id = (long)d.Seq, ProducersReceiptUuid = Guid.Parse(d.Uuid), ErpReferenceId = d.Erp, ProfileId = d.Profile, TypeCode = d.TypeCode,
                    DocumentId = d.Id, CreateAt = new DateTimeOffset(d.Created), IssueDate = new DateTimeOffset(d.Issue.Date), IssueTime = new DateTimeOffset(d.Issue),
                    TotalPaymentAmount = d.Payable, SupplierId = d.SenderId, SupplierTitle = d.SenderTitle, CustomerId = d.ReceiverId,
                    CustomerTitle = d.ReceiverTitle, LineCount = (long)d.Lines, Status = d.Status, StatusEnumValue = (long)En(d.Status),
                    StatusDescription = d.Description, Prefix = d.Id[..3], DocumentCurrencyCode = d.Currency, TaxTotal = L(d.Tax),
                    LineExtensionAmount = L(d.LineExt), TaxIncAmount = L(d.TaxInc), TaxExcAmount = L(d.TaxExc), PayableAmount = L(d.Payable)
                },
                Status = "Success", StatusEnumValue = (long)En("Success"), StatusDescription = (string)null, TraceId = Trace(), data
            };
        });

        // dealer About: a plain GET with no token
        app.MapGet("/v1/DealerDocument/About", () => Results.Json(new { name = "Super dealer document service", version = Cfg["Super:Version"] }, Opts))
            .RequireHost(H("dealerrestapi"));

        // stand-in only: a document from another party
        var all = new[] { "authrestapi", "gibuserlistrestapi", "einvoicerestapi", "earchiveinvoicerestapi", "echeckrestapi", "dealerrestapi",
            "edespatchinvoicerestapi", "eproducersreceiptrestapi" }.SelectMany(H).ToArray();
        app.MapPost("/stub/incoming", async (HttpContext c) =>
        {
            var r = await Read<IncomingReq>(c);
            if (r == null || r.kind is not ("Invoice" or "Despatch") || string.IsNullOrEmpty(r.xml))
                return Results.Json(new { status = "InputValidationFailed", statusDescription = "kind Invoice ya da Despatch, xml dolu olmalıdır" }, Opts, statusCode: 400);
            Doc d;
            try { d = Parse(r.kind, Encoding.UTF8.GetBytes(r.xml)); }
            catch (System.Xml.XmlException e) { return Results.Json(new { status = "InputValidationFailed", statusDescription = e.Message }, Opts, statusCode: 400); }
            lock (Gate)
            {
                if (Docs.Any(x => x.Uuid == d.Uuid)) return Results.Json(new { status = "DuplicateUUID", statusDescription = d.Uuid }, Opts, statusCode: 409);
                if (d.Id?.Length == 16 && Docs.Any(x => x.Owner == (d.SenderId ?? "") && x.Id == d.Id))
                    return Results.Json(new { status = "DuplicateID", statusDescription = d.Id }, Opts, statusCode: 409);
                d.ReceiverId ??= Cfg["Super:Identity"];
                d.ReceiverAlias = d.ReceiverId == Cfg["Super:Identity"] ? Cfg["Super:Alias"] : null;
                d.Owner = d.SenderId ?? "";
                Keep(d, null);
                return Results.Json(new { documentId = d.Id, uuid = d.Uuid }, Opts);
            }
        }).RequireHost(all);
    }

    static async Task<T> Read<T>(HttpContext c) where T : class
    {
        try { return await JsonSerializer.DeserializeAsync<T>(c.Request.Body, Opts); }
        catch (JsonException) { return null; }
    }

    // every document call needs the bearer token from /Auth/AccessToken
    static void Api<T>(WebApplication app, string[] hosts, string path, Func<Session, T, object> handle) where T : class =>
        app.MapPost(path, async (HttpContext c) =>
        {
            string auth = c.Request.Headers.Authorization;
            Session s = null;
            lock (Gate)
                if (auth != null && auth.StartsWith("Bearer ")) Tokens.TryGetValue(auth[7..].Trim(), out s);
            if (s == null) return Results.Json(new { status = "Unauthorized", statusDescription = "Geçersiz ya da eksik erişim anahtarı", traceId = Trace() }, Opts, statusCode: 401);
            var r = await Read<T>(c);
            if (r == null) return Results.Json(new { status = "InputValidationFailed", statusDescription = "İstek okunamadı", traceId = Trace() }, Opts, statusCode: 400);
            lock (Gate) return Results.Json(handle(s, r), Opts);
        }).RequireHost(hosts);

    static object Fail(string status, string description) => new { status, statusEnumValue = En(status), statusDescription = description, traceId = Trace() };
    static object NotFound() => Fail("NotFound", "Belge bulunamadı");
    static object BadType(string type) => Fail("InputValidationFailed", "Desteklenmeyen çıktı tipi: " + type);

    static string DocType(string userType) => C(userType) == "EDESPATCH" ? "DespatchAdvice" : "Invoice";
    static bool Is(SuperAlias a, string docType, string aliasType) =>
        a.DocumentType == docType && (string.IsNullOrEmpty(aliasType) || string.Equals(a.AliasType, aliasType, StringComparison.OrdinalIgnoreCase));

    static XElement El(XElement e, params string[] path) => path.Aggregate(e, (x, n) => x?.Elements().FirstOrDefault(c => c.Name.LocalName == n));

    static XElement Party(XElement root, params string[] roles) =>
        roles.Select(r => El(root, r, "Party")).FirstOrDefault(p => p != null);

    static string PartyId(XElement p) => p?.Elements().Where(e => e.Name.LocalName == "PartyIdentification").Select(e => El(e, "ID"))
        .FirstOrDefault(e => (string)e?.Attribute("schemeID") is "VKN" or "TCKN")?.Value.Trim();

    static string PartyTitle(XElement p) => p == null ? null
        : El(p, "PartyName", "Name")?.Value.Trim() ?? $"{El(p, "Person", "FirstName")?.Value} {El(p, "Person", "FamilyName")?.Value}".Trim();

    static decimal Amount(XElement root, params string[] path) =>
        decimal.TryParse(El(root, path)?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var v) ? v : 0;

    // reads a sent UBL document into what the list and get calls answer with
    static Doc Parse(string kind, byte[] xml)
    {
        var root = XDocument.Load(new MemoryStream(xml)).Root;
        var supplier = Party(root, "AccountingSupplierParty", "DespatchSupplierParty");
        var customer = Party(root, "AccountingCustomerParty", "DeliveryCustomerParty");
        DateTime.TryParse(El(root, "IssueDate")?.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, out var date);
        TimeSpan.TryParse(El(root, "IssueTime")?.Value, CultureInfo.InvariantCulture, out var time);
        return new Doc
        {
            Kind = kind, Xml = xml, Id = El(root, "ID")?.Value.Trim(), Uuid = root.Descendants().FirstOrDefault(e => e.Name.LocalName == "UUID")?.Value.Trim(),
            SenderId = PartyId(supplier), SenderTitle = PartyTitle(supplier), ReceiverId = PartyId(customer), ReceiverTitle = PartyTitle(customer),
            Profile = El(root, "ProfileID")?.Value, TypeCode = root.Elements().FirstOrDefault(e => e.Name.LocalName.EndsWith("TypeCode"))?.Value,
            Currency = El(root, "DocumentCurrencyCode")?.Value ?? "TRY", Issue = (date == default ? DateTime.Today : date.Date) + time,
            Payable = Amount(root, "LegalMonetaryTotal", "PayableAmount"), LineExt = Amount(root, "LegalMonetaryTotal", "LineExtensionAmount"),
            TaxExc = Amount(root, "LegalMonetaryTotal", "TaxExclusiveAmount"), TaxInc = Amount(root, "LegalMonetaryTotal", "TaxInclusiveAmount"),
            Allowance = Amount(root, "LegalMonetaryTotal", "AllowanceTotalAmount"), Tax = Amount(root, "TaxTotal", "TaxAmount"),
            Lines = root.Elements().Count(e => e.Name.LocalName is "InvoiceLine" or "DespatchLine" or "CreditNoteLine" or "ReceiptLine")
        };
    }

    // gives the document its id (its own 16-character number, else prefix + year + serial) and keeps it
    static void Keep(Doc d, string prefix)
    {
        if (d.Id == null || d.Id.Length != 16)
        {
            var head = ((prefix?.Length == 3 ? prefix : null) ?? Prefixes[d.Kind]).ToUpperInvariant() + d.Issue.Year;
            var last = Docs.Where(x => x.Owner == d.Owner && x.Id.StartsWith(head)).Select(x => long.TryParse(x.Id[7..], out var n) ? n : 0).DefaultIfEmpty(0).Max();
            d.Id = head + (last + 1).ToString("D9");
        }
        if (string.IsNullOrEmpty(d.Uuid)) d.Uuid = Guid.NewGuid().ToString();
        d.Seq = ++_seq;
        d.Envelope = Guid.NewGuid().ToString();
        d.Created = DateTime.Now;
        Docs.Add(d);
    }

    static (Doc, string, string) Store(Session s, string kind, string data, string prefix, string receiverAlias, string senderAlias, string erp, bool online = false)
    {
        Doc d;
        try { d = Parse(kind, Convert.FromBase64String(data ?? "")); }
        catch (Exception e) when (e is FormatException or System.Xml.XmlException) { return (null, "InputValidationFailed", e.Message); }
        if (!string.IsNullOrEmpty(d.Uuid) && !Guid.TryParse(d.Uuid, out _)) return (null, "InputValidationFailed", "UUID geçersiz: " + d.Uuid);
        if (d.SenderId != null && d.SenderId != s.Identity) return (null, "InvalidSender", "Gönderici " + d.SenderId + " oturumdaki " + s.Identity + " değil");
        if (kind is "Invoice" or "Despatch")
        {
            // the receiver must be in the GIB user list for this kind of document
            var type = kind == "Invoice" ? "Invoice" : "DespatchAdvice";
            var alias = Users.SelectMany(u => u.Aliases.Where(a => Is(a, type, "PK") && a.DeletionTime == null).Select(a => (u, a)))
                .FirstOrDefault(x => string.IsNullOrEmpty(receiverAlias) ? x.u.Identifier == d.ReceiverId : x.a.Name == receiverAlias);
            if (alias.a == null) return (null, "InvalidReceiver", "Alıcı kayıtlı kullanıcı değil: " + (receiverAlias ?? d.ReceiverId));
            d.ReceiverAlias = alias.a.Name;
            d.ReceiverId ??= alias.u.Identifier;
        }
        if (d.Uuid != null && Docs.Any(x => x.Uuid == d.Uuid)) return (null, "DuplicateUUID", d.Uuid);
        if (d.Id?.Length == 16 && Docs.Any(x => x.Owner == s.Identity && x.Id == d.Id)) return (null, "DuplicateID", d.Id);
        d.Owner = s.Identity;
        d.SenderId ??= s.Identity;
        d.SenderTitle ??= s.Title;
        d.SenderAlias = senderAlias;
        d.Erp = erp;
        d.Online = online;
        Keep(d, prefix);
        return (d, "Accepted", null);
    }

    static object SendResult((Doc d, string status, string description) r) => new
    {
        invoiceId = r.d?.Id, invoiceUUID = r.d?.Uuid, envelopeUUID = r.d?.Envelope, senderGbAlias = r.d?.SenderAlias, receiverPkAlias = r.d?.ReceiverAlias,
        status = r.status, statusEnumValue = En(r.status), statusDescription = r.description, statusDetails = r.description, traceId = Trace(), documentUrl = (string)null
    };

    static bool Mine(Session s, Doc d, string direction) => string.Equals(direction, "Incoming", StringComparison.OrdinalIgnoreCase)
        ? d.ReceiverId == s.Identity || (!string.IsNullOrEmpty(d.ReceiverAlias) && d.ReceiverAlias == s.Alias)
        : d.Owner == s.Identity;

    // by UUID or by document id, among the caller's outgoing or incoming documents of a kind
    static Doc Find(Session s, string kind, string direction, string key)
    {
        var d = Docs.FirstOrDefault(x => x.Kind == kind && (x.Uuid == key?.Trim() || x.Id == key?.Trim()) && Mine(s, x, direction));
        if (d != null && string.Equals(direction, "Incoming", StringComparison.OrdinalIgnoreCase)) d.Read = true;
        return d;
    }

    static IEnumerable<Doc> List(Session s, string kind, ListReq r, string outgoingStatus, string incomingStatus)
    {
        var status = string.Equals(r.documentDirection, "Incoming", StringComparison.OrdinalIgnoreCase) ? incomingStatus : outgoingStatus;
        var byCreate = string.Equals(r.filterDateType, "CreateDate", StringComparison.OrdinalIgnoreCase);
        return Docs.Where(d => d.Kind == kind && Mine(s, d, r.documentDirection) && (string.IsNullOrEmpty(status) || d.Status == status)
            && (byCreate ? d.Created : d.Issue) >= r.startDate.DateTime && (byCreate ? d.Created : d.Issue) < r.endDate.DateTime).ToList();
    }

    static object Statuses_(Session s, string[] kinds, StatusReq r) => new
    {
        status = "Success", statusEnumValue = En("Success"), statusDescription = (string)null, traceId = Trace(),
        invoiceStatuses = (r.uuidList ?? new()).Select(u => kinds.Select(k => Find(s, k, r.documentDirection, u)).FirstOrDefault(d => d != null))
            .Where(d => d != null).Select(d => new
            {
                invoiceUUID = d.Uuid, invoiceID = d.Id, envelopeUUID = d.Envelope, status = d.Status, statusEnumValue = En(d.Status),
                statusDescription = d.Description, gibStatus = (string)null, gibStatusMessage = (string)null, erpRecievedStatus = (string)null,
                erpRecievedStatusEnumValue = 0, erpStatus = (string)null, isRead = d.Read, documentId = d.Id
            }).ToList()
    };

    static void Answer(Doc d, string reply, string status, string note)
    {
        d.Reply = reply;
        d.Status = status;
        d.Description = note;
        d.ReplyDate = DateTime.Now;
        d.ReplyUuid = Guid.NewGuid().ToString();
    }

    // accept, reject or a receipt advice for an incoming despatch: keeps the receipt advice and changes the despatch
    static object DespatchReply(Session s, string reference, string reply, string status, string note, string uuid, byte[] xml = null, string erp = null)
    {
        var d = Find(s, "Despatch", "Incoming", reference);
        if (d == null) return NotFound();
        if (d.Reply != null) return Fail("Error", "İrsaliyeye daha önce yanıt verilmiş: " + d.Reply);
        if (uuid != null && Docs.Any(x => x.Uuid == uuid)) return Fail("DuplicateUUID", uuid);
        var ra = new Doc
        {
            Kind = "ReceiptAdvice", Uuid = Guid.TryParse(uuid, out _) ? uuid : null, Owner = s.Identity, SenderId = s.Identity, SenderTitle = s.Title,
            SenderAlias = d.ReceiverAlias, ReceiverId = d.SenderId, ReceiverTitle = d.SenderTitle, ReceiverAlias = d.SenderAlias, RefId = d.Uuid,
            Issue = DateTime.Now, Currency = d.Currency, Profile = d.Profile, Xml = xml, Erp = erp, Lines = d.Lines, Description = note
        };
        Keep(ra, null);
        Answer(d, reply, status, note);
        d.ReplyUuid = ra.Uuid;
        return new
        {
            receiptAdviceId = ra.Id, receiptAdviceUUID = ra.Uuid, envelopeUUID = ra.Envelope, supplierAlias = d.SenderAlias, customerAlias = d.ReceiverAlias,
            status = "Success", statusDescription = d.Status, statusDetails = note, traceId = Trace()
        };
    }

    static object Invoice(Doc d) => new
    {
        id = d.Seq, invoiceUUID = d.Uuid, profileId = d.Profile, documentId = d.Id, erpReferenceId = d.Erp, createAt = d.Created, issueDate = d.Issue.Date,
        issueTime = d.Issue, documentType = d.TypeCode, documentCurrencyCode = d.Currency, supplierId = d.SenderId, supplierTitle = d.SenderTitle,
        supplierAlias = d.SenderAlias, customerId = d.ReceiverId, customerTitle = d.ReceiverTitle, customerAlias = d.ReceiverAlias, taxTotal = d.Tax,
        payableAmount = d.Payable, isRead = d.Read ? 1 : 0, status = d.Status, statusEnumValue = En(d.Status), statusDescription = d.Description,
        envelopeUUID = d.Envelope, lineExtensionAmount = d.LineExt, taxIncAmount = d.TaxInc, taxExcAmount = d.TaxExc, allowanceTotalAmount = d.Allowance,
        lineCount = d.Lines, customerBranchId = 0, appRespUUID = d.ReplyUuid, appResp = d.Reply, appRespDate = d.ReplyDate?.ToString("s")
    };

    static object Despatch(Doc d) => new
    {
        id = d.Seq, despatchAdviceUUID = d.Uuid, profileId = d.Profile, documentId = d.Id, createAt = d.Created, issueDate = d.Issue.Date,
        issueTime = d.Issue, documentType = d.TypeCode, supplierId = d.SenderId, supplierTitle = d.SenderTitle, supplierAlias = d.SenderAlias,
        customerId = d.ReceiverId, customerTitle = d.ReceiverTitle, customerAlias = d.ReceiverAlias, lineCount = d.Lines, isRead = d.Read ? 1 : 0,
        status = d.Status, envelopeUUID = d.Envelope, statusDescription = d.Description, erpReferenceId = d.Erp
    };

    // the document as asked: its UBL, or a PDF view of it; zipped (one entry) when compressed data is asked for
    static byte[] Output(Doc d, string outputType, bool zip)
    {
        // The PDF is a short text summary of the stored fields, written by Pdf.Page. It is not the
        // invoice laid out through the stylesheet its UBL carries, which is how an e-invoice is
        // normally shown.
        var lines = new[] { $"{d.Kind} {d.Id}", $"UUID: {d.Uuid}", $"Tarih: {d.Issue:dd.MM.yyyy HH:mm}", $"Senaryo: {d.Profile} {d.TypeCode}",
            $"Gönderen: {d.SenderId} {d.SenderTitle}", $"Alıcı: {d.ReceiverId} {d.ReceiverTitle}",
            $"Ödenecek: {d.Payable.ToString(CultureInfo.InvariantCulture)} {d.Currency}", $"Durum: {d.Status} {d.Description}" };
        var (bytes, ext) = C(outputType) switch
        {
            "XML" => (d.Xml, "xml"),
            "PDF" => (Pdf.Page(lines), "pdf"),
            _ => (null, null)
        };
        if (bytes == null || !zip) return bytes;
        using var ms = new MemoryStream();
        using (var archive = new ZipArchive(ms, ZipArchiveMode.Create, true))
        using (var entry = archive.CreateEntry(d.Id + "." + ext).Open()) entry.Write(bytes);
        return ms.ToArray();
    }
}
