/*
 * Backs the vendor's startup checks and its shared base behaviour. AssemblyExtensions reads
 * product and version attributes, AssemblyConsistencyCheck compares them between two assemblies,
 * and SignatureCheck validates Authenticode signatures through AuthenticodeExaminer. Both checks
 * end the process with Environment.Exit(0) on failure instead of throwing. DeribitVendorBase
 * supplies fixed history, symbol-type and exchange metadata, plus the MessageReceived event that
 * RaiseMessage fires for subclasses.
 */
namespace 냎
{
    using AuthenticodeExaminer;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal static class AssemblyExtensions
    {
        public static string GetProduct(this Assembly q)
        {
            return q.GetAttribute<AssemblyProductAttribute>()?.Product;
        }

        /// <summary>
        /// Prefers AssemblyVersionAttribute and falls back to AssemblyFileVersionAttribute. The
        /// result is null when neither attribute is present.
        /// </summary>
        public static string GetVersion(this Assembly q)
        {
            return q.GetAttribute<AssemblyVersionAttribute>()?.Version ?? q.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        public static T GetAttribute<T>(this Assembly q) where T : Attribute
        {
            // Takes the first attribute of type T declared directly on the assembly (not
            // inherited), or null when there is none.
            return q.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
        }
    }

    internal static class AssemblyConsistencyCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSameProductAndVersion(Assembly q, Assembly r)
        {
            // Null on both sides compares equal, so two assemblies that both lack the attribute
            // pass.
            if (AssemblyExtensions.GetProduct(q) != AssemblyExtensions.GetProduct(r))
            {
                Environment.Exit(0);
            }

            if (AssemblyExtensions.GetVersion(q) != AssemblyExtensions.GetVersion(r))
            {
                Environment.Exit(0);
            }
        }
    }

    internal static class SignatureCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string q)
        {
            if (!IsSigned(q))
            {
                Environment.Exit(0);
            }
        }

        /// <summary>
        /// Any exception while reading or validating the file counts as unsigned. The rules depend
        /// on the file name. One specific name needs a fully valid signature from one certificate
        /// thumbprint. Any other file may also have an untrusted root, and needs either a second
        /// thumbprint or, when its name contains one of four markers, the first thumbprint.
        /// </summary>
        internal static bool IsSigned(string q)
        {
            try
            {
                FileInspector v = new FileInspector(q);
                SignatureCheckResult r = v.Validate(RevocationChecking.Offline);
                IEnumerable<AuthenticodeSignature> s = v.GetSignatures();
                string t = Path.GetFileName(q);

                if (t == a.j.낿())
                {
                    if (r != SignatureCheckResult.Valid)
                    {
                        return false;
                    }

                    // Thumbprints are upper-cased before comparing, so letter case in the
                    // certificate does not matter.
                    if (!s.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == a.j.넂()))
                    {
                        return false;
                    }
                }
                else
                {
                    // UntrustedRoot is accepted here, so a chain not trusted on this machine still
                    // passes for these files.
                    if (r != SignatureCheckResult.Valid && r != SignatureCheckResult.UntrustedRoot)
                    {
                        return false;
                    }

                    if (!s.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == a.j.냏()))
                    {
                        if (t.Contains(a.j.낒()) || t.Contains(a.j.낭()) || t.Contains(a.j.넌()) || t.Contains(a.j.냶()))
                        {
                            if (!s.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == a.j.넂()))
                            {
                                return false;
                            }
                        }
                        else
                        {
                            return false;
                        }
                    }
                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }
    }

    internal partial class DeribitVendorBase : Vendor
    {
        public event Action<Message> MessageReceived;

        /// <summary>
        /// Fixed metadata that does not depend on the connection: two aggregation names, twelve
        /// periods from one minute to one day, and Last as the only history type for both time and
        /// tick aggregation.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(System.Threading.CancellationToken cancelationToken)
        {
            HistoryMetadata passport = new HistoryMetadata();

            passport.AllowedAggregations
                = new string[] { a.j.냎(), a.j.낰() };

            passport.AllowedPeriodsHistoryAggregationTime
                = new Period[] {
                    Period.MIN1, Period.MIN3, Period.MIN5, Period.MIN10, Period.MIN15, Period.MIN30,
                    Period.HOUR1, Period.HOUR2, Period.HOUR3, Period.HOUR6, Period.HOUR12,
                    Period.DAY1 };

            passport.AllowedHistoryTypesHistoryAggregationTime
                = new HistoryType[] {
                    HistoryType.Last };

            passport.AllowedHistoryTypesHistoryAggregationTick
               = new HistoryType[] { HistoryType.Last };

            // History is downloaded in steps of 10,000 minutes (about 6.9 days) for minute data
            // and one hour for ticks.
            passport.DownloadingStep_Minute = TimeSpan.FromMinutes(10_000);

            passport.DownloadingStep_Tick = TimeSpan.FromHours(1);

            return passport;
        }

        public override MessageSymbolTypes GetSymbolTypes(System.Threading.CancellationToken token)
        {
            return new MessageSymbolTypes()
            {
                SymbolTypes = new List<SymbolType>()
                {
                    SymbolType.Crypto, SymbolType.Futures, SymbolType.Options
                },
            };
        }

        /// <summary>
        /// Always a single exchange entry, whatever the connection.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(System.Threading.CancellationToken token)
        {
            return new List<MessageExchange>()
            {
                new()
                {
                    Id = a.j.낣(),
                    ExchangeName = a.j.냯()
                }
            };
        }

        /// <summary>
        /// Catches and logs any exception thrown by a subscriber, so a failing handler does not
        /// propagate into the code raising the message. With no subscriber, nothing happens.
        /// </summary>
        protected void RaiseMessage(Message q)
        {
            try
            {
                MessageReceived?.Invoke(q);
            }
            catch (Exception r)
            {
                Core.Instance.Loggers.Log(a.j.냬() + r.Message, LoggingLevel.Error);
            }
        }
    }
}
