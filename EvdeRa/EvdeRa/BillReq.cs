/*
 * Defines the JSON-mapped types for bill (adisyon) exchange, serialized and deserialized with
 * Newtonsoft.Json. BillReq carries each receipt as its own JSON string, and ReceiptsSerialized_
 * turns those strings into ReceiptsSerialized objects. Each receipt holds PaymentList entries
 * whose paymentType getter works out a PaymentType from paymentTypeEx when none was set. BillRes,
 * BillSummaryRes and the BillDetail tree use JsonProperty attributes so that wire names such as
 * CheckNo or SaleItemList land on differently named C# properties. LoginEvdeRa only groups an
 * email, a password and two paths.
 */
using EvdeRa;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace EvdeRa
{
    /// <summary>
    /// Bill payload whose receipts arrive as a list of JSON strings rather than as nested objects.
    /// </summary>
    public class BillReq
    {
        public DateTime issuedAt { get; set; }
        public string billId { get; set; }
        public string tableNo { get; set; }
        public string title { get; set; }
        public int totalAmount { get; set; }
        public int netAmount { get; set; }
        public string detailSerialized { get; set; }
        public List<string> receiptsSerialized { get; set; }
        public string status { get; set; }
        public DateTime statusAt { get; set; }
        public string id { get; set; }


        /// <summary>
        /// Builds a new list on every read by deserializing each string in receiptsSerialized, so
        /// changes made to the returned objects are not written back into those strings.
        /// </summary>
        public List<ReceiptsSerialized> ReceiptsSerialized_
        {
            get
            {
                var Receipts = new List<ReceiptsSerialized>();
                // receiptsSerialized must be set before this getter runs, because the loop reads
                // it directly.
                foreach (string item in receiptsSerialized)
                {
                    // Each string is parsed on its own, so three entries give three
                    // ReceiptsSerialized objects in the same order.
                    Receipts.Add(JsonConvert.DeserializeObject<ReceiptsSerialized>(item));
                }
                return Receipts;
            }
        }
    }

    public class Invoice
    {
        public int invoiceType { get; set; }
        public string invoiceNo { get; set; }
        public string TCKN_VKN { get; set; }
    }

    public class PaymentList
       {
        /// <summary>
        /// A public field rather than a property, which Newtonsoft.Json also reads and writes by
        /// default.
        /// </summary>
        public ReceiptsSerialized receiptsSerialized;
        public DateTime PaymentDateTime { get; set; }
        public int BankBKMID { get; set; }
        public List<object> SubPayment { get; set; }
        public DateTime transactionDate { get; set; }
        public int batchNumber { get; set; }
        public int stanNumber { get; set; }
        public long paymentTypeEx { get; set; }

        /// <summary>
        /// Starts at 0, which is PAYMENTTYPE_EX, meaning the type has not been resolved yet.
        /// </summary>
        private PaymentType _paymentType;

        public PaymentType paymentType
        {
            get
            {
                // Resolves only while the stored type is still PAYMENTTYPE_EX and paymentTypeEx is
                // nonzero; the result is stored in _paymentType, so later changes to paymentTypeEx
                // are ignored after the first read that resolves it.
                if (_paymentType == PaymentType.PAYMENTTYPE_EX)
                {
                    if (paymentTypeEx != 0)
                    {
                        // Three specific paymentTypeEx values map to PAYMENTTYPE_CREDITCARD and a
                        // fourth maps to PAYMENTTYPE_OTHER.
                        if (paymentTypeEx == 0x10000000000000)
                        {
                            _paymentType = PaymentType.PAYMENTTYPE_CREDITCARD;
                        }
                        else if (paymentTypeEx == 0x20000000000000)
                        {
                            _paymentType = PaymentType.PAYMENTTYPE_CREDITCARD;
                        }

                        else if (paymentTypeEx == 0x40000000000000)
                        {
                            _paymentType = PaymentType.PAYMENTTYPE_CREDITCARD;
                        }
                        else if (paymentTypeEx == 0x80000000000000)
                        {
                            _paymentType = PaymentType.PAYMENTTYPE_OTHER;
                        }
                        else
                        {
                            // Any other value is cast directly, so a paymentTypeEx of 4 becomes
                            // PAYMENTTYPE_CREDITCARD and 16 becomes PAYMENTTYPE_MOBILE.
                            _paymentType = (PaymentType)paymentTypeEx;
                        }
                    }
                }
                return _paymentType;
            }
            set
            {
                _paymentType = value;
            }
        }
        public int paymentAmount { get; set; }
        public int paymentCurrency { get; set; }

        public decimal Amount
        {
            // Treats paymentAmount as hundredths and divides as decimal, so 1250 gives 12.50 with
            // no integer truncation.
            get { return (decimal)paymentAmount / 100; }
        }
    }

    public class ReceiptsSerialized
    {
        public int paidAmount { get; set; }
        public int EkuNo { get; set; }
        public int zNo { get; set; }
        public int receiptNo { get; set; }
        public DateTime TransDateTime { get; set; }
        public int ticketType { get; set; }
        public Invoice invoice { get; set; }
        public List<PaymentList> PaymentList { get; set; }
        public List<object> DiscountList { get; set; }
    }

    public class BillRes
    {
        public int ResultCode { get; set; }
        public string ResultMessage { get; set; }
        public bool AskCancelReason { get; set; }
        /// <summary>
        /// Defaults to 1 whenever the value is not assigned or not present in incoming JSON.
        /// </summary>
        public int TicketTypeChangeDisabled { get; set; }  = 1;
        public BillDetail Detail { get; set; }


    }

    public class BillDetail
    {
        /// <summary>
        /// The JSON name is CheckNo. Renaming the C# property leaves the wire format unchanged, but
        /// editing the attribute string changes it.
        /// </summary>
        [JsonProperty("CheckNo")]
        public int BillNr { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public int TicketType { get; set; }
        [JsonProperty("AdisyonName")]
        public string Title { get; set; }
        public InvoiceInfo InvoiceInfo { get; set; }
        [JsonProperty("SalesItemizerList")]
        public List<VATDepartment> VATDepartments { get; set; }
        [JsonProperty("SaleItemList")]
        public List<SaleItem> SaleItems { get; set; }
        [JsonProperty("PaymentList")]
        public List<OldPayment> Payments { get; set; }
        [JsonProperty("DiscountList")]
        public List<Discount> Discounts { get; set; }
        [JsonProperty("UserMessageList")]
        public List<UserMessage> UserMessages { get; set; }
    }



    public class InvoiceInfo
    {
        /// <summary>
        /// Nullable, so a missing InvoiceType in the JSON stays null instead of becoming 0.
        /// </summary>
        public int? InvoiceType { get; set; }
        public string InvoiceDate { get; set; }
        public string InvoiceNo { get; set; }
        [JsonProperty("TCKN_VKN")]
        public string TaxNr { get; set; }
    }

    public class UserMessage
    {
        public string Data { get; set; }
        public int? MessageType { get; set; }
        public int? MessageFont { get; set; }
        [JsonProperty("IsBold")]
        public bool Bold { get; set; }
        [JsonProperty("IsInverted")]
        public bool Inverted { get; set; }
        [JsonProperty("Position")]
        public int? HAlign { get; set; }
        public int? TicketPosition { get; set; }
    }

    public class OldPayment
    {
        public int? PaymentType { get; set; }
        public int? PaymentAmount { get; set; }
        [JsonProperty("PaymentDesc")]
        public string PaymentDescription { get; set; }
        public string PaymentInfo { get; set; }
        /// <summary>
        /// Defaults to 949 unless the JSON supplies a PaymentCurrency.
        /// </summary>
        public int PaymentCurrency { get; set; } = 949;
    }

    public class Discount
    {
        [JsonProperty("IndexOffItem")]
        public int? ItemIndex { get; set; }
        public string Text { get; set; }
        public string Type { get; set; }
        public long? Value { get; set; }
        public int? Orjin { get; set; }
    }

    public class SaleItem
    {
        public int Quantity { get; set; }
        /// <summary>
        /// Kept as short, like QuantityPrecision and TaxRate, so incoming values must fit in 16
        /// bits.
        /// </summary>
        public short QuantityType { get; set; }
        [JsonProperty("QuantityPrecission")]
        public short QuantityPrecision { get; set; }
        public short TaxRate { get; set; }
        [JsonProperty("SalesItemizerSeq")]
        public int DepartmentId { get; set; }
        public string Title { get; set; }
        public long UnitAmount { get; set; }
        public string Barcode { get; set; }
        /// <summary>
        /// Defaults to 949, matching the OldPayment currency default.
        /// </summary>
        public short CurrencyCode { get; set; } = 949;
    }

    public class VATDepartment
    {
        [JsonProperty("SalesItemizerSeq")]
        public int DepartmentId { get; set; }
        public string Name { get; set; }
        public int Percentage { get; set; }
    }
    public class BillSummaryRes
    {
       public int ResultCode { get; set; }
       public string ResultMessage { get; set; }
       public List<BillSummary> SummaryList { get; set; }
    }

    public class BillSummary {

        /// <summary>
        /// Adisyon NO  (Print Etmek için gerekmektedir.)
        /// </summary>
        [JsonProperty("AdisyonNo")]
        public int BillNr { get; set; }
        /// <summary>
        /// Typed long here, while BillReq carries its billId as a string.
        /// </summary>
        [JsonProperty("AdisyonID")]
        public long BillId { get; set; }

        /// <summary>
        /// Adisyon Başlığı
        /// </summary>
        [JsonProperty("AdisyonName")]
        public string Title { get; set; }

        /// <summary>
        /// Masa NO
        /// </summary>
        [JsonProperty("TableNo")]
        public string TableNr { get; set; }

        /// <summary>
        /// TotalAmount is nullable, but NetAmount is not, so a missing NetAmount reads as 0.
        /// </summary>
        public long? TotalAmount { get; set; }
        public long NetAmount { get; set; }
        public BillDetail Detail { get; set; }

    }

    /// <summary>
    /// Groups the login email and password with a basePath and a path.
    /// </summary>
    public class LoginEvdeRa
    {
       public string basePath { get; set; }
       public string email { get; set; }
       public string password { get; set; }
       public string path { get; set; }
    }

    /// <summary>
    /// Mirrors the PAYMENTTYPE constants in SybenoTSMConst; 0 marks a type still to be derived
    /// from paymentTypeEx.
    /// </summary>
    public enum PaymentType : int
    {
        PAYMENTTYPE_EX = 0,
        PAYMENTTYPE_CASH = 1,
        PAYMENTTYPE_CREDITCARD = 4,
        PAYMENTTYPE_TICKETCARD = 8,
        PAYMENTTYPE_MOBILE = 16,
        PAYMENTTYPE_BONUS = 512,
        PAYMENTTYPE_OTHER = 16384,
    }
}
