/*
 * Integration tests for the Start client against a local service. One test seeds two banks and
 * four transactions through Add, then checks the list returned after the first id. The other signs
 * in with a wrong password and compares refusal counts in the Log folder before and after.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Solnonex;
using Xunit;
using CsTests;

/// <summary>
/// Solnonex.Start against the Solnonex service at BasePath. Bank configurations and transactions are put in
/// through the service's _add endpoints with the token of the library's own login.
/// </summary>
public class SolnonexTests : TestBase
{
    /// <summary>
    /// Tests pass a different password to reach the failed sign-in path.
    /// </summary>
    private static UserInfo User(string password = "Banka.2024") => new UserInfo
    {
        BasePath = "http://127.0.0.1:8089/", UserName = "muhasebe", Password = password, ApiKey = "b78be9be44d7583c",
    };

    /// <summary>
    /// Builds the URL as BasePath + list + "/" + list + "_add", for example
    /// bank_account_data/bank_account_data_add, and returns data.id parsed from the JSON reply.
    /// </summary>
    private static string Add(Start s, string list, object row)
    {
        using (var w = new WebClient { Encoding = Encoding.UTF8 })
        {
            w.Headers[HttpRequestHeader.ContentType] = "application/json";
            // The token is read from LoginInfo.data, so Start must have signed in before any row
            // can be added.
            w.Headers[HttpRequestHeader.Authorization] = s.LoginInfo.data.token;
            w.Headers["Apikey"] = s.UserInfo.ApiKey;
            var reply = w.UploadString(s.UserInfo.BasePath + list + "/" + list + "_add", JsonConvert.SerializeObject(row));
            return (string)JObject.Parse(reply)["data"]["id"];
        }
    }

    [Fact]
    public void ListsTransactionsAfterAnIdOldestFirstWithTheirBank()
    {
        var s = new Start(User());
        var ziraat = Add(s, "bank_account_configuration", new { bankname = "Ziraat", bankiban = "TR12 0001 0000 0000 0000 0000 01" });
        var vakif = Add(s, "bank_account_configuration", new { bankname = "Vakıf", bankiban = "TR34 0001 5000 0000 0000 0000 02" });
        var ids = new[]
        {
            new { solnonex_bank_id = ziraat, bs_dc = "Debit", bs_code = "EFT", total = "10.00", opponent_iban = "" },
            new { solnonex_bank_id = vakif, bs_dc = "Credit", bs_code = "trf", total = "1,250.75", opponent_iban = "TR56 0006 2000 0000 0000 0000 03" },
            new { solnonex_bank_id = ziraat, bs_dc = "Debit", bs_code = "XYZ", total = "99.90", opponent_iban = "" },
            new { solnonex_bank_id = vakif, bs_dc = "Credit", bs_code = "TAH", total = "5.00", opponent_iban = "" },
        }.Select(t => Add(s, "bank_account_data", t)).ToList();

        // With 2 as the second argument, the expected reply is ids[1] and ids[2], oldest first, so
        // ids[3] is left out.
        var h = s.GetBankaHesapHareketleri(ids[0], 2);

        Assert.Equal(new[] { ids[1], ids[2] }, h.data.Select(d => d.id));
        Assert.Equal(new[] { "Vakıf", "Ziraat" }, h.data.Select(d => d.Banka.Ad));
        // Spaces in the stored IBAN are expected to be removed.
        Assert.Equal("TR340001500000000000000002", h.data[0].Banka.Iban);
        // Credit rows are expected to map to true and Debit rows to false.
        Assert.Equal(new[] { true, false }, h.data.Select(d => d.Giris));
        // Lower-case trf is expected as TRF, and the unlisted XYZ as EFT.
        Assert.Equal(new[] { BaseCode.TRF, BaseCode.EFT }, h.data.Select(d => d.BsCode).ToArray());
        Assert.Equal("TR560006200000000000000003", h.data[0].IbanIslem);
    }

    [Fact]
    public void WrongPasswordGivesNoListAndALogEntry()
    {
        // Counting first keeps entries from earlier runs out of the comparison.
        var before = Refusals();
        var s = new Start(User("yanlis"));

        Assert.False(s.LoginInfo.status);
        Assert.Null(s.GetBankaHesapHareketleri("0"));
        Assert.Equal(before + 2, Refusals()); // the sign-in, and the one the list tries again
    }

    // Log entries that carry the service's refusal.
    private static int Refusals()
    {
        var log = Path.Combine(Environment.CurrentDirectory, "Log");
        // Splitting on the refusal text gives one more piece than it has occurrences, so each file
        // adds its piece count minus one; a missing Log folder counts as zero.
        return Directory.Exists(log)
            ? Directory.GetFiles(log).Sum(f => File.ReadAllText(f).Split(new[] { "API anahtarı hatalı" }, StringSplitOptions.None).Length - 1)
            : 0;
    }
}
