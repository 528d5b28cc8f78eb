/*
 * Deserializes a transaction list reply and links each transaction to its bank configuration.
 * Datum maps renamed JSON fields and derives values on each read: a numeric bank id, a credit
 * flag, a BaseCode parsed with EFT as the fallback, and an IBAN with spaces removed. After
 * deserialization, Hareketler.SetBankalar is called with the configuration list to fill each
 * Datum.Banka by matching solnonex_bank_id.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Hareketler
{
    public class Datum
    {
        private string ibanIslem;
        public string id { get; set; }
        public string solnonex_bank_id { get; set; }

        /// <summary>
        /// Throws when solnonex_bank_id is null or not a whole number.
        /// </summary>
        public long ExternalBankId
        {
            get { return Int64.Parse(solnonex_bank_id); }
        }
        public string bank_id { get; set; }
        /// <summary>
        /// Filled by Hareketler.SetBankalar and left null when no configuration id matches.
        /// </summary>
        public Bankalar.Datum Banka { get; set; }
        public string bs_id { get; set; }

        [JsonProperty("balance")]
        public  string HesapBakiyesi { get; set; }
        [JsonProperty("total")]
        public string Tutar { get; set; }
        public string bs_name { get; set; }
        public string bs_dc { get; set; }
        
        /// <summary>
        /// True only when bs_dc is exactly "Credit". The comparison is case-sensitive, so "credit",
        /// "Debit" and null all give false.
        /// </summary>
        public bool Giris { get { return bs_dc == "Credit"; } }
        
        public string bs_code { get; set; }

        public Solnonex.BaseCode BsCode {
            get {
                // Parses the code without regard to case, so "trf" gives TRF. Null, empty or
                // unknown names fall back to EFT. Numeric strings are also accepted by Enum.Parse,
                // so "2" gives TAH.
                return Solnonex.Extensions.ToEnum<Solnonex.BaseCode>(bs_code, Solnonex.BaseCode.EFT);
            }
        }
        [JsonProperty("bs_note")]
        public string Aciklama { get; set; }

        [JsonProperty("bankiddbx")]
        public string IdIslem { get; set; }
        public string unique_id { get; set; }

        [JsonProperty("opponent_name")]
        public string AdIslem { get; set; }
        public string opponent_id { get; set; }

        [JsonProperty("opponent_iban")]
        public string IbanIslem
        {
            // Removes spaces on each read in the same way as Bankalar.Datum.Iban.
            get { return this.ibanIslem?.Replace(" ", ""); }
            set { ibanIslem = value; }
        }
        public string space1 { get; set; }
        public string space2 { get; set; }
        public string space3 { get; set; }
        public string space4 { get; set; }

        public string space5 { get; set; }

        public string space6 { get; set; }

        public string space7 { get; set; }
        public object solnonex_firma_id { get; set; }
        public object table_update_userlog { get; set; }
        public string created_in { get; set; }
        public string updated_in { get; set; }
        public string bs_date_issue { get; set; }
        public string bs_date_readed { get; set; }
        public string currency { get; set; }
        public string currency_symbol { get; set; }
        public string bank_short_name { get; set; }
        [JsonProperty("bank_name")]
        public string BankaAdi { get; set; }
        public string logo { get; set; }
        public string icon { get; set; }


        public override string ToString()
        {
            // Null parts become empty strings, so a row with all three values null prints as two
            // spaces.
            return IbanIslem + " " + BankaAdi + " "+ Aciklama;
        }
    }

    public class Hareketler
    {
        public bool status { get; set; }
        public List<Datum> data { get; set; }

        public bool showDetails { get; set; }

        /// <summary>
        /// Links each transaction to the configuration whose id equals its solnonex_bank_id as a
        /// string. Unmatched rows keep their previous Banka, and when ids repeat the last match
        /// wins. A null data list throws.
        /// </summary>
        public void SetBankalar(Bankalar.Root bankalar)
        {
            _bankalar = bankalar;
            foreach (var hareket in data)
            {
                // Checked inside the loop, so a null root or null data list leaves every
                // transaction's Banka unchanged instead of throwing.
                if (_bankalar != null && _bankalar.data != null)
                {
                    foreach (var banka in _bankalar.data)
                    {
                        // Ordinal string equality, so "07" does not match "7", and no numeric
                        // parsing takes place.
                        if (hareket.solnonex_bank_id == banka.id)
                        {
                            hareket.Banka = banka;
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Keeps the last configuration root passed to SetBankalar.
        /// </summary>
        private Bankalar.Root _bankalar { get; set; }
    }
}
