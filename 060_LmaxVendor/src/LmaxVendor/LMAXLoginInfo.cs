/*
 * Holds a user name and password fixed at construction, plus a demo flag that can still be changed
 * afterwards.
 */
namespace LMAXVendor
{
    internal sealed class LmaxLoginInfo
    {
        public string UserName { get; private set; }

        public string Password { get; private set; }

        public bool IsDemo { get; set; }

        public LmaxLoginInfo(string userName, string password, bool isDemo)
        {
            UserName = userName;
            Password = password;
            IsDemo = isDemo;
        }
    }
}
