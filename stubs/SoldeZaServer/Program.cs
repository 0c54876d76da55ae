// Stand-in for the SoldeZa exchange server: starts it on 127.0.0.1 and prints the URLs to put into SoldeZaConfig.
namespace SoldeZaServer
{
    public static class Program
    {
        public static async Task Main(string[] args)
        {
            var port = args.Length > 0 ? int.Parse(args[0]) : 0;
            await using var server = await SoldeZaExchangeServer.StartAsync(port);
            Console.WriteLine($"BaseRestUrl={server.RestUrl}");
            Console.WriteLine($"BaseWebSocketUrl={server.WebSocketUrl}");
            await Task.Delay(Timeout.Infinite);
        }
    }
}
