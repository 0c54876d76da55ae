// Stand-in for the SelmeRen service: starts it on 127.0.0.1 with one account (wmid, user, password from the
// arguments) and prints the address to set as SelmeRenClient.BaseUri.
namespace SelmeRenServer
{
    public static class Program
    {
        public static async Task Main(string[] args)
        {
            var port = args.Length > 0 ? int.Parse(args[0]) : 0;
            await using var server = await SelmeRenService.StartAsync(port);
            server.AddAccount(args.Length > 1 ? args[1] : "1", args.Length > 2 ? args[2] : "user", args.Length > 3 ? args[3] : "password");
            Console.WriteLine($"BaseUri={server.BaseUri}");
            await Task.Delay(Timeout.Infinite);
        }
    }
}
