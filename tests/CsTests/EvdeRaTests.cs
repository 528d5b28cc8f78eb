/*
 * Tests the JSON boundary of the bill exchange in both directions. Incoming bill JSON, including
 * receipts that arrive as JSON strings, is read into BillReq. Extended payment codes are turned
 * into payment types, and amounts become decimals. Outgoing BillRes and BillSummaryRes objects are
 * checked for the terminal's property names and for values they fill in themselves.
 */
using System.Collections.Generic;
using System.Linq;
using EvdeRa;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace CsTests
{
    public class EvdeRaTests : TestBase
    {
        [Fact]
        public void ReadsABillWithItsReceiptsAndWritesTheTerminalsNames()
        {
            // The receipt is serialized on its own first because the bill carries receipts as an
            // array of JSON strings, which BillReq must parse into ReceiptsSerialized_.
            var receipt = JsonConvert.SerializeObject(new
            {
                paidAmount = 2500, zNo = 7, receiptNo = 12,
                invoice = new { invoiceType = 1, invoiceNo = "F1", TCKN_VKN = "1234567890" },
                PaymentList = new object[] {
                    new { paymentTypeEx = 0x20000000000000L, paymentAmount = 1250 },
                    new { paymentTypeEx = 1L, paymentAmount = 1250 } }
            });
            var json = JsonConvert.SerializeObject(new
            {
                billId = "B1", tableNo = "5", totalAmount = 2500, netAmount = 2500,
                issuedAt = "2024-03-15T10:00:00", receiptsSerialized = new[] { receipt }
            });

            var bill = JsonConvert.DeserializeObject<BillReq>(json);
            var r = bill.ReceiptsSerialized_.Single();
            Assert.Equal(("B1", 2500, 12, "1234567890"), (bill.billId, bill.totalAmount, r.receiptNo, r.invoice.TCKN_VKN));
            // Payment order is kept: the first extended code must map to credit card and the code
            // 1 to cash.
            Assert.Equal(new[] { PaymentType.PAYMENTTYPE_CREDITCARD, PaymentType.PAYMENTTYPE_CASH }, r.PaymentList.Select(p => p.paymentType).ToArray());
            // Amounts travel in minor units, so 1250 + 1250 = 2500 must read back as 25.00m.
            Assert.Equal(25.00m, r.PaymentList.Sum(p => p.Amount));

            // BillDetail is built with its own member names; the asserts below show which terminal
            // name each member must serialize to.
            var detail = new BillDetail
            {
                BillNr = 3, Title = "Masa 5",
                InvoiceInfo = new InvoiceInfo { TaxNr = "1234567890" },
                VATDepartments = new List<VATDepartment> { new VATDepartment { DepartmentId = 1, Percentage = 10 } },
                SaleItems = new List<SaleItem> { new SaleItem { Quantity = 1, QuantityPrecision = 3, DepartmentId = 1, UnitAmount = 2500 } },
                Payments = new List<OldPayment> { new OldPayment { PaymentType = 4, PaymentAmount = 2500, PaymentDescription = "Kart" } },
                Discounts = new List<Discount> { new Discount { ItemIndex = 0, Value = 100 } },
                UserMessages = new List<UserMessage> { new UserMessage { Data = "Afiyet", Bold = true, HAlign = 0 } }
            };
            var res = JObject.Parse(JsonConvert.SerializeObject(new BillRes { Detail = detail }));
            // TicketTypeChangeDisabled is never set here, so the expected 1 has to come from
            // BillRes itself.
            Assert.Equal(1, (int)res["TicketTypeChangeDisabled"]);
            var d = res["Detail"];
            Assert.Equal(3, (int)d["CheckNo"]);
            Assert.Equal("Masa 5", (string)d["AdisyonName"]);
            Assert.Equal("1234567890", (string)d["InvoiceInfo"]["TCKN_VKN"]);
            // The single VAT department has DepartmentId 1 and must appear with SalesItemizerSeq
            // 1.
            Assert.Equal(1, (int)d["SalesItemizerList"][0]["SalesItemizerSeq"]);
            Assert.Equal(3, (int)d["SaleItemList"][0]["QuantityPrecission"]);
            // No currency is set on the item or payment, so 949 must be filled in during
            // serialization.
            Assert.Equal(949, (int)d["SaleItemList"][0]["CurrencyCode"]);
            Assert.Equal("Kart", (string)d["PaymentList"][0]["PaymentDesc"]);
            Assert.Equal(949, (int)d["PaymentList"][0]["PaymentCurrency"]);
            Assert.Equal(0, (int)d["DiscountList"][0]["IndexOffItem"]);
            Assert.True((bool)d["UserMessageList"][0]["IsBold"]);
            Assert.Equal(0, (int)d["UserMessageList"][0]["Position"]);

            var summary = JObject.Parse(JsonConvert.SerializeObject(new BillSummaryRes
            {
                SummaryList = new List<BillSummary> { new BillSummary { BillNr = 3, BillId = 99, Title = "Masa 5", TableNr = "5", NetAmount = 2500 } }
            }))["SummaryList"][0];
            // AdisyonID is read as long, so BillId 99 must survive as a 64-bit value.
            Assert.Equal((3, 99L, "Masa 5", "5"), ((int)summary["AdisyonNo"], (long)summary["AdisyonID"], (string)summary["AdisyonName"], (string)summary["TableNo"]));
        }

        /// <summary>
        /// Each row pairs one extended code with the type it must produce, and a zero code must
        /// give PAYMENTTYPE_EX.
        /// </summary>
        [Theory]
        [InlineData(0x10000000000000L, PaymentType.PAYMENTTYPE_CREDITCARD)]
        [InlineData(0x40000000000000L, PaymentType.PAYMENTTYPE_CREDITCARD)]
        [InlineData(0x80000000000000L, PaymentType.PAYMENTTYPE_OTHER)]
        [InlineData(0L, PaymentType.PAYMENTTYPE_EX)]
        public void PaymentTypeComesFromTheExtendedCode(long ex, PaymentType expected)
        {
            // Only paymentTypeEx is set, so paymentType must be derived from it alone.
            Assert.Equal(expected, new PaymentList { paymentTypeEx = ex }.paymentType);
        }
    }
}
