/*
 * Describes the JSON reply of the bank-account configuration list: Root carries a status flag and
 * a list of Datum, one per account configuration, with most properties filled by matching JSON
 * names and Ad and Iban filled from "bankname" and "bankiban". Hareketler.SetBankalar later
 * attaches these Datum objects to transactions by id.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Bankalar
{
    public class Datum
    {
        /// <summary>
        /// Holds the IBAN exactly as deserialized; spaces are removed only when Iban is read.
        /// </summary>
        private string iban;
        /// <summary>
        /// Matched as a string against a transaction's solnonex_bank_id.
        /// </summary>
        public string id { get; set; }
        public string bank { get; set; }
        [JsonProperty("bankname")]
        public string Ad { get; set; }

        public string account_name { get; set; }
        public string status { get; set; }
        public string balance { get; set; }
        public string bankusername { get; set; }
        public string bankusernameid { get; set; }
        public string bankpass { get; set; }
        public string bankiddbx { get; set; }
        public string bankcurrency { get; set; }
        public string bankcode { get; set; }
        public string bankfirmname { get; set; }
        public string bankfirmcode { get; set; }
        public string bankaccountnum { get; set; }
        public string bankserviceaddress { get; set; }
        [JsonProperty("bankiban")]
        public string Iban
        {
            // Strips every space on each read, so "AB12 3456" comes back as "AB123456". A null
            // value stays null.
            get { return iban?.Replace(" ", ""); }
            set {iban = value;}
        }
        public string bank_customer_no { get; set; }
        public string bankserviceid { get; set; }
        public string enviroment { get; set; }
        public string bankfirmkey { get; set; }
        public string bankcenternum { get; set; }
        public string bs_error { get; set; }
        public string space1 { get; set; }
        public string space2 { get; set; }
        public string space3 { get; set; }
        public string space4 { get; set; }
        public string space5 { get; set; }
        public string space6 { get; set; }
        public string space7 { get; set; }
        public string created_in { get; set; }
        public string updated_in { get; set; }
        /// <summary>
        /// Typed as object, so whatever Newtonsoft produces for this JSON token is kept without
        /// conversion to string.
        /// </summary>
        public object bs_last_work { get; set; }
        public object bs_last_update { get; set; }
        public string bankcurrency_symbol { get; set; }
    }

    public class Root
    {
        public bool status { get; set; }
        /// <summary>
        /// Null when the reply has no "data" key. Hareketler.SetBankalar checks for this before
        /// looping.
        /// </summary>
        public List<Datum> data { get; set; }
    }
}
