// Stands in for: the maker's history cache server (016's loaders and history vendor read it), on 127.0.0.1 for the
// tests: "<folder>/" lists the day files as JSON, "<path>" returns a file's bytes (Brotli-compressed CSV: the day
// files, the instruments master file). It counts the requests it serves by path.
using System.Collections.Concurrent;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json;

namespace HistoryGatewayServer;

public sealed class DayFilesServer : IDisposable
{
    private readonly HttpListener listener = new();
    private readonly ConcurrentDictionary<string, (DateTime Day, byte[] Bytes)> files = new();
    public ConcurrentDictionary<string, int> Requests { get; } = new();
    public string BaseUrl { get; }

    public DayFilesServer()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        this.BaseUrl = $"http://127.0.0.1:{port}/";
        this.listener.Prefixes.Add(this.BaseUrl);
        this.listener.Start();
        _ = Task.Run(this.Serve);
    }

    public void AddDay(string folder, DateTime day, string csv) => this.AddFile($"{folder}/{day:yyyyMMdd}", csv, day);

    public void AddFile(string path, string csv, DateTime day = default)
    {
        using var ms = new MemoryStream();
        using (var brotli = new BrotliStream(ms, CompressionLevel.Fastest, true))
            brotli.Write(Encoding.UTF8.GetBytes(csv));
        this.files[path] = (day, ms.ToArray());
    }

    private async Task Serve()
    {
        while (this.listener.IsListening)
        {
            HttpListenerContext ctx;
            try { ctx = await this.listener.GetContextAsync(); } catch { return; }
            var path = Uri.UnescapeDataString(ctx.Request.Url!.AbsolutePath.TrimStart('/'));
            this.Requests.AddOrUpdate(path, 1, (_, n) => n + 1);
            byte[] body = null;
            if (path.EndsWith('/'))
            {
                var nodes = this.files.Where(f => f.Key.StartsWith(path) && f.Key.IndexOf('/', path.Length) < 0)
                    .OrderBy(f => f.Value.Day)
                    .Select(f => new { Name = f.Key[path.Length..], DateTime = f.Value.Day }).ToArray();
                if (nodes.Length > 0)
                    body = JsonSerializer.SerializeToUtf8Bytes(nodes);
            }
            else if (this.files.TryGetValue(path, out var file))
                body = file.Bytes;

            ctx.Response.StatusCode = body == null ? 404 : 200;
            if (body != null)
                await ctx.Response.OutputStream.WriteAsync(body);
            ctx.Response.Close();
        }
    }

    public void Dispose() => this.listener.Close();
}
