// Stand-in for the socket-stream library (AlvoTo.Modules.ServerStream) that is not in the repository: the names 037's
// VS link names in its using alias; no member of it is called.
namespace AlvoTo.Modules.ServerStream
{
    public static class ServerStream
    {
    }
}
