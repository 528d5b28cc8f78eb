// Stands in for the accounting database's function dbo.RAKAMYAZIYA(@AMOUNT money, @curid int, @d_doviz_ad_id bigint):
// the amount in Turkish words, with the currency's name from DOVIZ_AD, e.g. 1180.50, TRY -> "bin yüz seksen TRY elli kuruş".
using System.Globalization;
using Microsoft.Data.Sqlite;

/// <summary>
/// Registers a SQLite function that rounds the amount to two places, takes the currency name from
/// DOVIZ_AD by the third argument, and spells the whole and fractional parts in Turkish words.
/// </summary>
static class Rakamyaziya
{
    static readonly string[] Birler = { "", "bir", "iki", "üç", "dört", "beş", "altı", "yedi", "sekiz", "dokuz" };
    static readonly string[] Onlar = { "", "on", "yirmi", "otuz", "kırk", "elli", "altmış", "yetmiş", "seksen", "doksan" };
    static readonly string[] Basamak = { "", "bin", "milyon", "milyar", "trilyon" };

    public static void Register(SqliteConnection db) =>
        db.CreateFunction("RAKAMYAZIYA", (object amount, object curid, object dovizId) => Yaz(amount, dovizId, db));

    static string Yaz(object amount, object dovizId, SqliteConnection db)
    {
        var tutar = Math.Round(Convert.ToDecimal(amount, CultureInfo.InvariantCulture), 2);
        using var cmd = db.CreateCommand();
        cmd.CommandText = "SELECT AD FROM DOVIZ_AD WHERE ID = $id";
        cmd.Parameters.AddWithValue("$id", dovizId ?? 0L);
        var doviz = cmd.ExecuteScalar() as string ?? "";
        var lira = (long)Math.Truncate(Math.Abs(tutar));
        var kurus = (int)((Math.Abs(tutar) - lira) * 100);
        var s = (tutar < 0 ? "eksi " : "") + Sayi(lira) + " " + doviz;
        return (kurus > 0 ? s + " " + Sayi(kurus) + " kuruş" : s).Trim();
    }

    static string Sayi(long n)
    {
        if (n == 0) return "sıfır";
        var parca = new List<string>();
        for (var i = 0; n > 0; i++, n /= 1000)
        {
            var uc = (int)(n % 1000);
            if (uc == 0) continue;
            var yuz = uc / 100;
            var s = (yuz > 1 ? Birler[yuz] + " " : "") + (yuz > 0 ? "yüz " : "") + Onlar[uc / 10 % 10] + " " + (i == 1 && uc == 1 ? "" : Birler[uc % 10]);
            parca.Insert(0, string.Join(" ", (s + " " + Basamak[i]).Split(' ', StringSplitOptions.RemoveEmptyEntries)));
        }
        return string.Join(" ", parca);
    }
}
