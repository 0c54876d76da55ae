/*
 * Serves as the base adapter between a stream connection and its subclasses: it serialises
 * subscribe and unsubscribe requests to JSON and sends them through StreamSender, and parses
 * incoming text or gzip-compressed messages into a JObject before passing it to a fixed chain of
 * checks. The chain first runs the abstract 낿(JObject) and then 낭, either of which ends parsing
 * with false, then 낿 with an out object, which returns a value found at one token path, and
 * finally the abstract 낒 that yields stream metadata and message. StreamSender must be set before
 * any request is sent.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace 낰;
internal abstract class HuobiStreamAdapterBase : IStreamConnectionAdapter
{
    protected const string 낻냪 = "ping";
    protected const string 낻냟 = "pong";
    protected const string 낻넑 = "err-msg";
    protected const string 낻낵 = "ch";
    protected const string 낻났 = "auth";
    private const int BufferSize = 4096;
    /// <summary>
    /// Null properties are omitted from outgoing requests; the serializer copies the same setting
    /// for reading compressed messages.
    /// </summary>
    private JsonSerializerSettings _serializerSettings;
    private JsonSerializer _serializer;
    private IStreamSender _streamSender;

    public IStreamSender StreamSender
    {
        get
        {
            return _streamSender;
        }
        set
        {
            _streamSender = value;
        }
    }

    public HuobiStreamAdapterBase()
    {
        _serializerSettings = new JsonSerializerSettings
        {
            NullValueHandling = NullValueHandling.Ignore
        };
        _serializer = new JsonSerializer
        {
            NullValueHandling = _serializerSettings.NullValueHandling
        };
    }

    public virtual void Ping(CancellationToken cancellationToken)
    {
    }

    /// <summary>
    /// Sends one request per stream, in array order, each built from the stream's Name; a null
    /// array throws.
    /// </summary>
    public virtual void Subscribe(StreamMetadata[] streams, CancellationToken token)
    {
        foreach (StreamMetadata obj in streams)
        {
            낿(new 낰낓<string>(obj.Name), token);
        }
    }

    public virtual void Unsubscribe(StreamMetadata[] streams, CancellationToken token)
    {
        foreach (StreamMetadata obj in streams)
        {
            낿(new 낰낻<string>(obj.Name), token);
        }
    }

    public bool TryParseMessage(string json, out StreamMetadata streamMetadata, out object message)
    {
        JObject t = JsonConvert.DeserializeObject<JObject>(json);
        return 낿(t, out streamMetadata, out message);
    }

    /// <summary>
    /// Decompresses the whole gzip payload into memory in 4096-byte reads, rewinds it, and reads
    /// JSON from it, using the decompressed length as the reader buffer size.
    /// </summary>
    public bool TryParseMessage(byte[] date, out StreamMetadata streamMetadata, out object message)
    {
        using (GZipStream sourceStream = new GZipStream(new MemoryStream(date), CompressionMode.Decompress))
        {
            using (MemoryStream memoryStream = new MemoryStream())
            {
                int contentLength = 0;
                int totalByteCount = 0;
                byte[] array = new byte[BufferSize];
                do
                {
                    contentLength = sourceStream.Read(array, 0, BufferSize);
                    if (contentLength > 0)
                    {
                        memoryStream.Write(array, 0, contentLength);
                        totalByteCount += contentLength;
                    }
                }
                while (contentLength > 0);
                memoryStream.Seek(0L, SeekOrigin.Begin);
                using (StreamReader textReader = new StreamReader(memoryStream, Encoding.Default, detectEncodingFromByteOrderMarks: true, totalByteCount))
                {
                    using (JsonTextReader reader = new JsonTextReader(textReader))
                    {
                        JObject t = _serializer.Deserialize<JObject>(reader);
                        return 낿(t, out streamMetadata, out message);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Returns true as soon as 낿 with an out object finds a value, in which case the stream
    /// metadata stays null; only otherwise does 낒 run.
    /// </summary>
    protected virtual bool 낿(JObject t, out StreamMetadata @as, out object bo)
    {
        @as = null;
        bo = null;
        if (낿(t))
        {
            return false;
        }
        if (낭(t))
        {
            return false;
        }
        if (낿(t, out bo))
        {
            return true;
        }
        return 낒(t, out @as, out bo);
    }

    /// <summary>
    /// Selects a single token by path and returns its text; a missing token gives null and false.
    /// </summary>
    protected virtual bool 낿(JObject t, out object @as)
    {
        JToken val = t.SelectToken(a.az.낒냎());
        @as = ((val != null) ? val.ToString() : null);
        return @as != null;
    }

    /// <summary>
    /// The default never stops parsing; an override returning true makes the parse report false.
    /// </summary>
    protected virtual bool 낭(JObject t)
    {
        return false;
    }

    /// <summary>
    /// Used by Subscribe and Unsubscribe; the cancellation token passes straight to the send call.
    /// </summary>
    protected void 낿(object t, CancellationToken @as)
    {
        String s = JsonConvert.SerializeObject(t, _serializerSettings);
        StreamSender.Send(s, @as);
    }

    public virtual object SendRequest(object message, CancellationToken token)
    {
        return null;
    }

    protected abstract bool 낒(JObject p0, out StreamMetadata p1, out object p2);

    protected abstract bool 낿(JObject p0);

    protected abstract bool 낒(JObject p0);
}
