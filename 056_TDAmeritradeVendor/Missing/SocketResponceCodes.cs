// Written for 056 from its callers: the streamer's response code (callers compare it with 0, success). Its named
// values are not in the repository, so none are named here; any number binds.
namespace TDAmeritradeVendor
{
    public enum SocketResponceCodes
    {
    }
}
