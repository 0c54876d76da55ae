/*
 * Reads per-server connection settings from text resources embedded in the assembly and offers
 * them as a sorted pick list and as a lookup by server key. It also holds two DateTime helpers and
 * an alert callback that writes to the platform log. The parser's constructor does all the reading
 * once: it scans matching resources in parallel, builds one config object per resource and stores
 * it in a concurrent dictionary. GetServerVariants and GetConnectionParamsByServerName only read
 * that dictionary afterwards.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;

using TradingPlatform.BusinessLayer;

using com.prideren.rapi;

namespace WeltenoVendor
{
    public static class DateTimeExtensionMethods
    {
        public const long TicksPerMicrosecond = 10;
        public static long Microseconds(this DateTime self)
        {
            // Ticks modulo TicksPerMillisecond (10000) keeps only the sub-millisecond remainder,
            // and dividing by 10 turns it into microseconds, so the result is always 0 to 999. For
            // example, a remainder of 2345 ticks gives 234.5, which is floored to 234.
            return (int)Math.Floor((self.Ticks % TimeSpan.TicksPerMillisecond) / 10.0d);
        }
        public static DateTime AddMicroseconds(this DateTime self, long microseconds)
        {
            // One tick is 100 ns, so each microsecond is 10 ticks; adding 5 microseconds adds 50
            // ticks.
            return self.AddTicks(microseconds * TicksPerMicrosecond);
        }
    }

    class MyAdmCallbacks : AdmCallbacks
    {
        public override void Alert(AlertInfo oInfo)
        {
            System.Text.StringBuilder oBuf = new System.Text.StringBuilder();
            // The alert's dump text is written to the platform log at the Trading level.
            oInfo.Dump(oBuf);
            Core.Instance.Loggers.Log(oBuf.ToString(), LoggingLevel.Trading, null);
        }
    }

    sealed class WeltenoConnectionConfig
    {
        #region Properties

        public string SystemName { get; set; }
        public string GatewayName { get; set; }

        public string REngineParamsAdmCnnctPt { get; set; }
        public string REngineParamsDmnSrvrAddr { get; set; }
        public string REngineParamsDomainName { get; set; }
        public string REngineParamsLicSrvrAddr { get; set; }
        public string REngineParamsLocBrokAddr { get; set; }
        public string REngineParamsLoggerAddr { get; set; }

        public string sCnnctPt { get; set; }
        public string sMdCnnctPt { get; set; }
        public string sMdCnnctPtAggregated { get; set; }
        public string sIhCnnctPt { get; set; }
        public string sTsCnnctPt { get; set; }
        public string sPnLCnnctPt { get; set; }

        #endregion

        public WeltenoConnectionConfig()
        {
        }

        /// <summary>
        /// Each string property is copied across; strings are immutable, so later setter calls on
        /// either object leave the other unchanged. A null original throws a
        /// NullReferenceException.
        /// </summary>
        public WeltenoConnectionConfig(WeltenoConnectionConfig original)
        {
            SystemName = original.SystemName;
            GatewayName = original.GatewayName;

            REngineParamsAdmCnnctPt = original.REngineParamsAdmCnnctPt;
            REngineParamsDmnSrvrAddr = original.REngineParamsDmnSrvrAddr;
            REngineParamsDomainName = original.REngineParamsDomainName;
            REngineParamsLicSrvrAddr = original.REngineParamsLicSrvrAddr;
            REngineParamsLocBrokAddr = original.REngineParamsLocBrokAddr;
            REngineParamsLoggerAddr = original.REngineParamsLoggerAddr;

            sCnnctPt = original.sCnnctPt;
            sMdCnnctPt = original.sMdCnnctPt;
            sMdCnnctPtAggregated = original.sMdCnnctPtAggregated;
            sIhCnnctPt = original.sIhCnnctPt;
            sTsCnnctPt = original.sTsCnnctPt;
            sPnLCnnctPt = original.sPnLCnnctPt;
        }
    }

    sealed class WeltenoConnectionConfigParcer
    {
        /// <summary>
        /// Keyed by the server name derived from the resource name; it is a concurrent dictionary
        /// because the parallel workers in the constructor write to it at the same time.
        /// </summary>
        private readonly ConcurrentDictionary<string, WeltenoConnectionConfig> dict;

        public WeltenoConnectionConfigParcer()
        {
            dict = new ConcurrentDictionary<string, WeltenoConnectionConfig>();

            var assembly = Assembly.GetExecutingAssembly();

            // Each resource is parsed independently, and the only shared write is the dictionary
            // indexer. Processing order is unspecified. Any exception in a worker comes out of the
            // constructor as an AggregateException.
            Parallel.ForEach(
                assembly.GetManifestResourceNames()
                    .Where(x => x.StartsWith("WeltenoVendor.RApiConfig"))
                    .Where(x => x.EndsWith(".txt"))
                    .ToArray(),
                (resourceName) =>
                {
                    using (var stream = assembly.GetManifestResourceStream(resourceName))
                    using (var reader = new System.IO.StreamReader(stream))
                    {
                        // The first two lines must each be "label: value"; only the segment
                        // between the first and second colon is kept. A line without a colon, or a
                        // missing line, throws.
                        var converted = new WeltenoConnectionConfig
                        {
                            SystemName = reader.ReadLine().Split(":")[1].Trim(),
                            GatewayName = reader.ReadLine().Split(":")[1].Trim(),
                        };

                        // The server key is the last dot-separated segment of the resource name
                        // with the suffix removed and spaces turned into underscores. For example,
                        // "WeltenoVendor.RApiConfig.Foo Bar_connection_params.txt" gives
                        // "Foo_Bar".
                        var serverName = resourceName
                            .Replace("_connection_params.txt", string.Empty)
                            .Replace(" ", "_")
                            .Split(".")
                            .Last();

                        // Entry lines are parsed only after the marker line checked below has been
                        // seen, and everything before it is skipped.
                        var read = false;

                        while (!reader.EndOfStream)
                        {
                            var readLine = reader.ReadLine();

                            // Blank lines are skipped both before and after the marker.
                            if (string.IsNullOrEmpty(readLine))
                                continue;

                            // Lines starting with "=" are skipped in both phases, before the
                            // marker check.
                            if (readLine.StartsWith("="))
                                continue;

                            if (!read)
                            {
                                // The match is exact and untrimmed, and the marker line itself is
                                // consumed by the continue.
                                read = readLine == "For .NET Welteno APIs :";
                                continue;
                            }

                            readLine = readLine.Trim();

                            // After the marker, only trimmed lines that start with '*' are treated
                            // as entries; all other lines are ignored.
                            if (readLine.StartsWith("*"))
                            {
                                readLine = readLine.TrimStart('*');

                                // The separator includes its spaces. Dots are removed from the key
                                // so it can match a property name: "REngineParams.AdmCnnctPt"
                                // becomes "REngineParamsAdmCnnctPt".
                                var split = readLine.Split(" : ");

                                var key = split[0].Trim().Replace(".", string.Empty);

                                // Keys that match no case are ignored. A repeated key overwrites
                                // the earlier value. A known key with no " : " part throws when
                                // split[1] is read.
                                switch (key)
                                {
                                    case nameof(converted.REngineParamsAdmCnnctPt):
                                        converted.REngineParamsAdmCnnctPt = split[1].Trim();
                                        break;
                                    case nameof(converted.REngineParamsDmnSrvrAddr):
                                        converted.REngineParamsDmnSrvrAddr = split[1].Trim();
                                        break;
                                    case nameof(converted.REngineParamsDomainName):
                                        converted.REngineParamsDomainName = split[1].Trim();
                                        break;
                                    case nameof(converted.REngineParamsLicSrvrAddr):
                                        converted.REngineParamsLicSrvrAddr = split[1].Trim();
                                        break;
                                    case nameof(converted.REngineParamsLocBrokAddr):
                                        converted.REngineParamsLocBrokAddr = split[1].Trim();
                                        break;
                                    case nameof(converted.REngineParamsLoggerAddr):
                                        converted.REngineParamsLoggerAddr = split[1].Trim();
                                        break;
                                    case nameof(converted.sCnnctPt):
                                        converted.sCnnctPt = split[1].Trim();
                                        break;
                                    case nameof(converted.sMdCnnctPt):
                                        {
                                            // Two entries share this key. A value containing
                                            // "aggregated" keeps only its first space-separated
                                            // token for the aggregated field, so "host:port
                                            // (aggregated)" gives "host:port". Any other value
                                            // goes to sMdCnnctPt.
                                            var link = split[1].Trim();
                                            if (link.Contains("aggregated"))
                                                converted.sMdCnnctPtAggregated = link.Split(" ").FirstOrDefault();
                                            else
                                                converted.sMdCnnctPt = link;
                                        }
                                        break;
                                    case nameof(converted.sIhCnnctPt):
                                        converted.sIhCnnctPt = split[1].Trim();
                                        break;
                                    case nameof(converted.sTsCnnctPt):
                                        converted.sTsCnnctPt = split[1].Trim();
                                        break;
                                    case nameof(converted.sPnLCnnctPt):
                                        converted.sPnLCnnctPt = split[1].Trim();
                                        break;
                                }
                            }
                        }

                        // If two resources yield the same key, the indexer overwrites, and
                        // whichever worker finishes last wins.
                        dict[serverName] = converted;
                    }
                }
            );
        }

        public List<SelectItem> GetServerVariants()
        {
            // The display text is SystemName plus GatewayName and the value is the dictionary key.
            // Results are sorted by text because dictionary enumeration order is unspecified.
            return dict.Select(x => new SelectItem(x.Value.SystemName + " " + x.Value.GatewayName, x.Key)).OrderBy(x => x.Text).ToList();
        }

        public WeltenoConnectionConfig GetConnectionParamsByServerName(string serverName)
        {
            // An unknown name returns null. A null name makes TryGetValue throw an
            // ArgumentNullException.
            if (dict.TryGetValue(serverName, out var value))
                return value;

            return null;
        }
    }
}
