/*
 * Three static checks end the process through Environment.Exit(0) when a condition fails: two
 * Authenticode signature checks with the same rules, and an assembly product and version
 * comparison. A history processor wraps a plain tick-Last processor and merges runs of trades into
 * one item. It does this both for bulk history and for live items raised by the inner processor,
 * and the merge state persists across both paths. Initialize must run before any other processor
 * method, because it creates the inner processor that the others forward to.
 */
#pragma warning disable CS1591
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;

using AuthenticodeExaminer;
using TradingPlatform.BusinessLayer;

namespace Integrity
{
    /// <summary>
    /// IsValid does the work, and EnsureValid turns a false result into process termination with
    /// exit code 0.
    /// </summary>
    internal static class FileSignatureCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureValid(string filePath)
        {
            if(!IsValid(filePath))
            {
                Environment.Exit(0);
            }//if
        }//method

        /// <summary>
        /// The signatures are validated with offline revocation checking. For a file named exactly
        /// a.ah.낿(), the result must be Valid and some certificate thumbprint must equal a.ah.넃().
        /// Any other file may also pass with UntrustedRoot. It needs a thumbprint equal to
        /// a.ah.냔(), or, if its name contains any of four substrings, one equal to a.ah.넃().
        /// </summary>
        internal static bool IsValid(string filePath)
        {
            try
            {
                var inspector = new FileInspector(filePath);

                var checkResult = inspector.Validate(RevocationChecking.Offline);
                var signatures = inspector.GetSignatures();
                var fileName = Path.GetFileName(filePath);
                if(fileName == a.ah.낿())
                {
                    if(checkResult != SignatureCheckResult.Valid)
                    {
                        return false;
                    }//if
                    // Thumbprints are upper-cased before the ordinal equality test, so the
                    // comparison ignores the case of the certificate's hex string.
                    if(!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
                    {
                        return false;
                    }//if
                }
                else
                {
                    if(checkResult != SignatureCheckResult.Valid && checkResult != SignatureCheckResult.UntrustedRoot)
                    {
                        return false;
                    }//if
                    if(!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.냔()))
                    {
                        // This fallback applies only when no signature matched a.ah.냔(). Names
                        // without any of the substrings fail at once.
                        if(fileName.Contains(a.ah.낒()) || fileName.Contains(a.ah.낭()) || fileName.Contains(a.ah.넌()) || fileName.Contains(a.ah.냶()))
                        {
                            if(!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
                            {
                                return false;
                            }//if
                        }//if
                        else
                        {
                            return false;
                        }//else
                    }//if
                }//else
            }//try
            catch (Exception)
            {
                // Any exception yields false, including one thrown inside the thumbprint lambdas.
                // The file counts as invalid rather than the error propagating.
                return false;
            }//catch

            return true;
        }//method
    }//class
}//namespace

namespace HistoryProcessorTickLastAggregated
{
    /// <summary>
    /// Consecutive Last trades with the same price and aggressor flag are folded into the earliest
    /// one while they fall within the configured delay. The folded item's volumes are summed in
    /// place.
    /// </summary>
    public sealed class HistoryProcessorTickLastAggregated : HistoryProcessor
    {
        /// <summary>
        /// This processor is created in Initialize with the same request but plain tick-Last
        /// aggregation. Quotes, bar timing and raw history all go through it.
        /// </summary>
        private IHistoryProcessor innerProcessor;
        /// <summary>
        /// This is the first item of the group now being merged. It is not advanced on a merge, so
        /// the delay is measured from the group's start.
        /// </summary>
        private HistoryItemLast lastItem;
        /// <summary>
        /// A zero or negative delay makes every time test pass, so nothing is merged.
        /// </summary>
        private long timeDelayTicks;

        public static HistoryAggregation GetInfo()
        {
            return new HistoryAggregationTickLastAggregated();
        }//method

        public override SubscribeQuoteType? GetSubscribeQuoteType => SubscribeQuoteType.LastTrade;

        public HistoryProcessorTickLastAggregated() : base()
        {
            IsResetOnDayOpeningAllowed = true;
        }//method

        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            // The request's aggregation must be the aggregated type; otherwise this throws, with
            // the actual aggregation name appended to the message.
            if(historyRequestParameters.Aggregation is not HistoryAggregationTickLastAggregated aggregation)
            {
                throw new InvalidOperationException(a.ah.냎() + historyRequestParameters.Aggregation.Name);
            }//if

            base.Initialize(historyRequestParameters);

            timeDelayTicks = aggregation.TimeDelay.Ticks;

            // The copied parameters differ only in aggregation, so the inner processor produces
            // one item per trade for this processor to merge.
            innerProcessor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(new HistoryRequestParameters(historyRequestParameters)
            {
                Aggregation = new HistoryAggregationTick(HistoryType.Last),
            });
            if(innerProcessor == null)
            {
                throw new InvalidOperationException(a.ah.냂());
            }//if

            // Live items reach this processor only through this handler, and they share lastItem
            // with AggregateHistory.
            innerProcessor.NewHistoryItem += OnInnerNewHistoryItem;
        }//method

        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            if(historyHolder == null)
            {
                throw new ArgumentNullException(a.ah.낰());
            }//if
            if(historyHolder.History == null)
            {
                throw new ArgumentNullException(a.ah.낣());
            }//if
            // This checks the holder's own parameters: the history passed in must already be plain
            // tick-Last data.
            if(historyHolder.RequestParameters.Aggregation is not HistoryAggregationTick aggregation)
            {
                throw new InvalidOperationException(a.ah.냜());
            }//if
            if(aggregation.HistoryType != HistoryType.Last)
            {
                throw new InvalidOperationException(a.ah.냻());
            }//if
            
            // Items for which MergeItem returns null were absorbed into an earlier item, so
            // dropping them leaves one entry per merged group.
            return innerProcessor.AggregateHistory(historyHolder).OfType<HistoryItemLast>().Select(MergeItem).Where(item => item != null).ToList<IHistoryItem>();
        }//method

        public override void ProcessQuote(MessageQuote messageQuote)
        {
            innerProcessor.ProcessQuote(messageQuote);
        }//method

        public override string GetTimeToNextBar()
        {
            return innerProcessor.GetTimeToNextBar();
        }//method

        /// <summary>
        /// A null return means the item was absorbed; otherwise the item starts a new group. For
        /// example, with a one-second delay, trades at 0.0 s and 0.4 s at the same price and flag
        /// give one item. A trade at 1.2 s starts a new one, since 1.2 − 0.0 ≥ 1.0.
        /// </summary>
        private HistoryItemLast MergeItem(HistoryItemLast item)
        {
            if(lastItem == null)
            {
                lastItem = item;

                return item;
            }//if
            
            if(item.Price != lastItem.Price)
            {
                lastItem = item;

                return item;
            }//if

            if(item.AggressorFlag != lastItem.AggressorFlag)
            {
                lastItem = item;

                return item;
            }//if

            if(item.TicksLeft - lastItem.TicksLeft >= timeDelayTicks)
            {
                lastItem = item;

                return item;
            }//if

            // This also starts a new group whenever the base class reports a reset between the two
            // times.
            if(IsResetRequired(lastItem.TicksLeft, item.TicksLeft))
            {
                lastItem = item;

                return item;
            }//if

            // Volumes are summed, but open interest and funding rate take the newest trade's
            // value.
            lastItem.Volume += item.Volume;
            lastItem.QuoteAssetVolume += item.QuoteAssetVolume;
            lastItem.OpenInterest = item.OpenInterest;
            lastItem.FundingRate = item.FundingRate;

            return null;
        }//method

        /// <summary>
        /// Items that are not HistoryItemLast are ignored.
        /// </summary>
        private void OnInnerNewHistoryItem(object sender, HistoryEventArgs e)
        {
            if(e.HistoryItem is not HistoryItemLast historyItem)
            {
                return;
            }//if

            // An absorbed trade is reported as an update of the existing item; otherwise lastItem
            // is now the new trade and is raised as a new item.
            if(MergeItem(historyItem) == null)
            {
                OnHistoryItemUpdated(new HistoryEventArgs()
                {
                    HistoryItem = lastItem
                });
            }//if
            else
            {
                OnNewHistoryItem(new HistoryEventArgs()
                {
                    HistoryItem = lastItem
                });
            }//else
        }//method
    }//class
}//namespace

namespace Integrity
{
    /// <summary>
    /// Each lookup returns null when the assembly lacks the attribute.
    /// </summary>
    internal static class AssemblyInfoExtensions
    {
        public static string GetProduct(this Assembly assembly)
        {
            return GetAttribute<AssemblyProductAttribute>(assembly)?.Product;
        }//method

        public static string GetVersion(this Assembly assembly)
        {
            // The file version is used only when the assembly-version attribute or its value is
            // null.
            return GetAttribute<AssemblyVersionAttribute>(assembly)?.Version ?? GetAttribute<AssemblyFileVersionAttribute>(assembly)?.Version;
        }//method

        public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute
        {
            // Inherited attributes are not searched, and only the first match is returned.
            return assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
        }//method
    }//class
}//namespace

namespace Integrity
{
    internal static partial class AssemblyIdentityCheck
    {
        /// <summary>
        /// Product is compared before version, and either mismatch ends the process with exit code
        /// 0. Null values compare equal, so two assemblies both lacking an attribute pass that
        /// test.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureMatch(Assembly first, Assembly second)
        {
            if(AssemblyInfoExtensions.GetProduct(first) != AssemblyInfoExtensions.GetProduct(second))
            {
                Environment.Exit(0);
            }//if
            if(AssemblyInfoExtensions.GetVersion(first) != AssemblyInfoExtensions.GetVersion(second))
            {
                Environment.Exit(0);
            }//if
        }//method
    }//class
}//namespace

namespace Integrity
{
    /// <summary>
    /// IsValid applies the same acceptance rules as FileSignatureCheck.IsValid, and EnsureValid
    /// exits with code 0 on failure.
    /// </summary>
    internal static class ModuleSignatureCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureValid(string filePath)
        {
            if(!IsValid(filePath))
            {
                Environment.Exit(0);
            }//if
        }//method

        internal static bool IsValid(string filePath)
        {
            try
            {
                var inspector = new FileInspector(filePath);

                var checkResult = inspector.Validate(RevocationChecking.Offline);
                var signatures = inspector.GetSignatures();
                var fileName = Path.GetFileName(filePath);
                if(fileName == a.ah.낿())
                {
                    if(checkResult != SignatureCheckResult.Valid)
                    {
                        return false;
                    }//if
                    if(!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
                    {
                        return false;
                    }//if
                }
                else
                {
                    if(checkResult != SignatureCheckResult.Valid && checkResult != SignatureCheckResult.UntrustedRoot)
                    {
                        return false;
                    }//if
                    if(!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.냔()))
                    {
                        // As in FileSignatureCheck, a name containing any of these substrings may
                        // pass with the a.ah.넃() thumbprint instead.
                        if(fileName.Contains(a.ah.낒()) || fileName.Contains(a.ah.낭()) || fileName.Contains(a.ah.넌()) || fileName.Contains(a.ah.냶()))
                        {
                            if(!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
                            {
                                return false;
                            }//if
                        }//if
                        else
                        {
                            return false;
                        }//else
                    }//if
                }//else
            }//try
            catch (Exception)
            {
                return false;
            }//catch

            return true;
        }//method
    }//class
}//namespace
#pragma warning restore CS1591
