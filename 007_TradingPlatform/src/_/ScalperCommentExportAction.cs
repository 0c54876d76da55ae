/*
 * Export action: it passes the shared comment cache to the selected wrapper and reports the
 * resulting message as a local deal ticket and a log entry.
 */
using TradingPlatform.BusinessLayer;
using 난;
using 너;

namespace 냣
{
    internal class ScalperCommentExportAction : ScalperCommentActionBase
    {
        protected override string ActionName { get { return g.qf.냣낸(); } }
        protected override string QuickActionName { get { return g.qf.냣낦(); } }
        protected override 난넃[] AvailableWrappersType
        {
            get
            {
                // Offers three wrapper types, while the import action offers four.
                return new 난넃[] { 난넃.낒너낲, 난넃.낒너낕, 난넃.낒너낶, };
            }
        }

        public ScalperCommentExportAction(ScalperCommentCache 명령인스턴스) : base(명령인스턴스) { }

        /// <summary>
        /// Runs only when the action is enabled and switched on and both a wrapper and a cache
        /// exist. It does not call base.ExecuteAction, so ActionExecuted is not raised, and an
        /// empty message is not reported.
        /// </summary>
        protected override void ExecuteAction(난냾 타입)
        {
            if (Enabled && EnabledAction && currentWrapper != null && ScalperCommentCache != null)
            {
                currentWrapper.낿(ScalperCommentCache, 타입, out string message);

                if (!string.IsNullOrEmpty(message))
                {
                    Core.Instance.PushDealTicket(ActionName, message, DealTicketType.Local);
                    Core.Instance.Loggers.Log(g.qf.냣낽() + ActionName + g.qf.낭냔() + message);
                }
            }
        }
    }
}
