/*
 * Holds a host and port pair for one server endpoint, set once through the constructor and
 * read-only afterwards.
 */
namespace miriNexV20Vendor
{
    class miriNexServerConnectionSettings
    {
        public string Host { get; }
        public int Port { get; }

        public miriNexServerConnectionSettings(string host, int port)
        {
            Host = host;
            Port = port;
        }
    }
}
