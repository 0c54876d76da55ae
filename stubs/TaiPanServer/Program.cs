// Stand-in for a TAI-PAN RTD server: starts it on 127.0.0.1 and prints the address to put into the connection's
// "TCP/IP address" setting. Its master data and prices are what its host adds (AddSymbol, Publish...).
namespace TaiPanServer
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            var port = args.Length > 0 ? int.Parse(args[0]) : 0;
            var password = args.Length > 1 ? args[1] : "rtd";
            using var server = RtdServer.Start(password, port);
            Console.WriteLine($"Address={server.Address}");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
