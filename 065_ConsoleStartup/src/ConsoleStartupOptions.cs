/*
 * Holds the listener address and port read from command-line arguments through the CommandLine
 * library's Option attributes.
 */
using CommandLine;

namespace ConsoleStartup
{
    public class ConsoleStartupOptions
    {
        /// <summary>
        /// Given as -a or --address; parsing reports an error when it is missing.
        /// </summary>
        [Option('a', "address", Required = true,
          HelpText = "Set address to start listener at console")]
        public string SocketAddress { get; set; }

        /// <summary>
        /// Given as -p or --port; the value must parse as an int.
        /// </summary>
        [Option('p', "port", Required = true,
          HelpText = "Set port to start listener at console")]
        public int SocketPort { get; set; }
    }
}
