/*
 * Import action: it loads a cache through the selected wrapper and, if that yields one, copies
 * each loaded symbol entry into the shared cache. It then raises ActionExecuted and reports the
 * wrapper's message as a local deal ticket and a log entry. A null result leaves the shared cache
 * as it was, and only the message is reported, if there is one.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using 난;
using 너;

namespace 냣
{
    internal class ScalperCommentImportAction : ScalperCommentActionBase
    {
        protected override string ActionName { get { return g.qf.냣냵(); } }
        protected override string QuickActionName { get { return g.qf.냣냚(); } }
        protected override 난넃[] AvailableWrappersType
        {
            get
            {
                return new 난넃[] { 난넃.낒너낲, 난넃.낒너낕, 난넃.낒너낢, 난넃.낒너낶, };
            }
        }

        public ScalperCommentImportAction(ScalperCommentCache 명령인스턴스) : base(명령인스턴스) { }

        protected override void ExecuteAction(난냾 타입)
        {
            if (Enabled && EnabledAction && currentWrapper != null)
            {
                // If the shared cache or its dictionary is missing, the call does nothing and
                // reports nothing.
                if (ScalperCommentCache?.CacheBySymbol != null)
                {
                    ScalperCommentCache loaded = currentWrapper.낿(타입, out string message);
                    // Null means there is nothing to apply; the wrapper's message, if any, is
                    // still reported.
                    if (loaded == null)
                    {
                        if (!string.IsNullOrEmpty(message))
                        {
                            Core.Instance.PushDealTicket(ActionName, message, DealTicketType.Local);
                            Core.Instance.Loggers.Log(g.qf.냣낽() + ActionName + g.qf.낭냔() + message);
                        }
                        return;
                    }

                    // The cache is reset only once a load has returned one, so a failed load keeps it.
                    ScalperCommentCache.냎();

                    // Entries are copied into the existing dictionary by key, so the shared
                    // ScalperCommentCache stays the same object, and a symbol found in the loaded
                    // cache takes the loaded entry.
                    foreach (KeyValuePair<Symbol, ScalperSymbolComments> pair in loaded.CacheBySymbol)
                    {
                        ScalperCommentCache.CacheBySymbol[pair.Key] = pair.Value;
                    }

                    // Raised after the copy, so listeners see the new comments. The report below
                    // it still runs when a non-null result comes with an error message.
                    base.ExecuteAction(타입);

                    if (!string.IsNullOrEmpty(message))
                    {
                        Core.Instance.PushDealTicket(ActionName, message, DealTicketType.Local);
                        Core.Instance.Loggers.Log(g.qf.냣낽() + ActionName + g.qf.낭냔() + message);
                    }
                }
            }
        }
    }
}
