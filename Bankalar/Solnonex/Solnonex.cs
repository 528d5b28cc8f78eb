/*
 * Start is the client for the web service. Its constructor logs in at once through _auth and
 * stores the reply in LoginInfo. Each list call goes through _executeGet: it logs in again if
 * there is no successful login, posts a Filtre.Root JSON body with token and key headers, and
 * deserializes the reply into T. On any failure it logs the error and returns default(T).
 * GetBankaHesapHareketleri chains two such calls, one for transactions and one for configurations,
 * and links their results.
 */
using Login;
using System;
using System.Net;
using RestSharp;
using Utility;
using Newtonsoft.Json;

namespace Solnonex
{
    public class Start
    {
        public readonly UserInfo UserInfo;
        public LoginInfo LoginInfo;

        public Start(UserInfo userInfo)
        {
            this.UserInfo = userInfo;


            // Construction performs a network request. Login failures do not throw; they are
            // stored in LoginInfo as a Fail reply.
            _auth();
        }

        /// <summary>
        /// For example, id "100" with lenght 50 asks for at most 50 rows with id &gt; 100,
        /// ascending by id. The method returns null when the request fails or the reply has no
        /// list.
        /// </summary>
        public Hareketler.Hareketler GetBankaHesapHareketleri(string id, int lenght = 50)
        {
            var filter = new Filtre.Root(id,lenght);
            var result = _executeGet<Hareketler.Hareketler>("bank_account_data/bank_account_data_list", filter);
            if (result != null && result.data == null)
            {
                // A status-false reply carries no list.
                result = null;
            }

           
            

            if (result != null)
            {
                // A second request. If it fails, bankalar is null and SetBankalar leaves every
                // Banka unset.
                var bankalar =_getBankaListesi();
                result.SetBankalar(bankalar);
            }

            return result;
        }

        private Bankalar.Root _getBankaListesi()
        {
            return _executeGet<Bankalar.Root>("bank_account_configuration/bank_account_configuration_list", null);
        }

        #region PRIVATE FUNCTIONS
        private void _auth()
        {
            try
            {
                // BasePath is joined without a separator, so it must end with a slash.
                var client = new RestClient(UserInfo.BasePath + "ws/login");
                var request = new RestRequest(Method.POST);
                request.AddHeader("Content-Type", "application/x-www-form-urlencoded");
                request.AddParameter("username", UserInfo.UserName);
                request.AddParameter("password", UserInfo.Password);
                request.AddParameter("solnonex_api_key", UserInfo.ApiKey);
                var response = client.Execute(request);
                var responseString = response.Content;
                // Any status other than 200 is stored as a Fail reply, so the next _executeGet
                // call tries to log in again.
                if (response.StatusCode != HttpStatusCode.OK)
                {
                    var message = _getErrorMessage(response, responseString);
                    Log.GetInstance.Log(ref message);
                    LoginInfo = LoginInfo.Fail(message);
                }
                else
                {
                    // A 200 reply whose status is false is stored as it is. An empty body
                    // deserializes to null, which also triggers a new login on the next call.
                    LoginInfo = JsonConvert.DeserializeObject<LoginInfo>(responseString);
                }
            }
            catch (Exception ex)
            {
                var message = ex.Message;
                Log.GetInstance.Log(ref message);
                LoginInfo = LoginInfo.Fail(message);
            }
        }

        private string _getErrorMessage(IRestResponse response, string responseString)
        {
            // When the body is empty, the status code name, such as "Unauthorized", is used as the
            // message.
            var message = responseString == null || responseString.Length == 0 ? response.StatusCode.ToString() : responseString;
            return "Status : Solnonex kullanici bilgilerini kontrol ediniz " + message;
        }


        private T _executeGet<T>(string path, Filtre.Root filter = null)
        {
            try
            {
                // Logs in again at most once per call, and only when there is no reply yet or the
                // stored one has status false.
                if (LoginInfo == null || !this.LoginInfo.status)
                {
                    _auth();
                }

                // After a failed login, LoginInfo or its data is null, so this line throws, and
                // the catch below logs the error and returns default(T).
                if (LoginInfo.data.token == null)
                {
                    return default(T);
                }

                if (filter == null)
                {
                    // With no filter, the default body is used: id > 0, ascending, limit 200.
                    filter = new Filtre.Root();
                }


                var client = new RestClient(UserInfo.BasePath + path);
                var request = new RestRequest(Method.POST);
                request.AddHeader("Content-Type", "application/json");
                // The token is sent as the whole header value, with no scheme prefix.
                request.AddHeader("Authorization", LoginInfo.data.token);
                request.AddHeader("Apikey", UserInfo.ApiKey);
                request.RequestFormat = DataFormat.Json;
                request.AddBody(filter);
                var response = client.Execute(request);
                var responseString = response.Content;
                if (response.StatusCode != HttpStatusCode.OK)
                {
                    var message = _getErrorMessage(response, responseString);
                    Log.GetInstance.Log(ref message);
                    return default(T);
                }

                // The reply is deserialized whatever its status field says. Callers such as
                // GetBankaHesapHareketleri check for a null list.
                return JsonConvert.DeserializeObject<T>(responseString);
            }
            catch (Exception ex)
            {


                var message = ex.Message;
                Log.GetInstance.Log(ref message);
                return default(T);
            }
        }
        #endregion
    }
    public class UserInfo
    {
        public string BasePath { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public string ApiKey { get; set; }

    }

    public static class Extensions
    {
        /// <summary>
        /// Converts the enum through IConvertible, so BaseCode.TAH gives 2.
        /// </summary>
        public static int ExEnumInt<T>(this T enumVal)
        {
            return Convert.ToInt32(enumVal);
        }

        /// <summary>
        /// Enum.Parse throws on null, empty or unknown names, and the catch turns those into
        /// defaultValue. For enum value types, t is never null, so the second check does not change
        /// the result.
        /// </summary>
        public static T ToEnum<T>(this string value, T defaultValue)
        {
            T t;
            try
            {
                t = (T)Enum.Parse(typeof(T), value, true);
            }
            catch (Exception)
            {
                t = defaultValue;
            }


            if (t == null)
            {
                t = defaultValue;
            }


            return t;
        }
    }

    public enum BaseCode
    {
        EFT
        ,BOE
        ,TAH
        ,TRF
        ,
    }
}
