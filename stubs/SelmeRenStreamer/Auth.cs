// Stand-in for the SelmeRen streamer client library: the end-user credentials sent at stream login.
namespace SelmeRen.Streamer.Client.Auth
{
    public class EnduserCredentials
    {
        public string Wmid { get; }
        public string Username { get; }
        public string Password { get; }

        public EnduserCredentials(string wmid, string username, string password)
        {
            Wmid = wmid;
            Username = username;
            Password = password;
        }
    }
}
