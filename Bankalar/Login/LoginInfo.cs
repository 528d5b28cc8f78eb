/*
 * Models the login reply: a status flag, Data with the token, and a message. Fail builds a
 * status-false reply with no Data for requests that failed.
 */
namespace Login
{
    public class Data
    {

        public string created_at { get; set; }

        public string token { get; set; }

    }
    public class LoginInfo
    {
        public bool status { get; set; }
        public Data data { get; set; }


        public string message { get; set; }
        public static LoginInfo Fail(string message)
        {
            return new LoginInfo
            {
                status = false,
                message = message
            };
        }
    }
}
