/*
 * Groups several position tools that meet at one price spot into a single ladder object. The label
 * shows their summed settlement PnL. Closing the group either passes the close to its only member
 * or closes every position after one shared confirmation. The positions are sorted with the
 * renderer's 냕() comparer and closed one after another on a background task.
 */
namespace 너
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Scalper;
    using 넎;
    using 냤;
    using 냣;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;

    internal class ScalperPositionGroupTool : 넎.ScalperToolGroupBase<냤.ScalperPositionTool>
    {
        protected override IEnumerable<TextComponent> ToolInfoText
        {
            get
            {
                var result = new List<TextComponent>();
                // Each member's SettlementProfit is net PnL when present, else gross PnL. Members
                // with neither are left out of the sum.
                var list = this.낒넑냯.Where(tool => tool.SettlementProfit != null).Select(tool => tool.SettlementProfit).ToList();
                // When no member has a PnL figure, the label is a single text component and no sum
                // is shown.
                if (list.Count == 0)
                {
                    result.Add(new TextComponent
                    {
                        Text = g.qf.낒낤(),
                        PositionIndex = 0u,
                        ShowPriority = 0u
                    });
                    return result;
                }
                double total = 0;
                foreach (PnLItem item in list)
                {
                    total += item.Value;
                }
                // Values are added as plain numbers and formatted with the first item's asset. For
                // example, 12.5 and -2.5 show as 10 in that asset.
                TradingPlatform.BusinessLayer.Asset asset = list.First().Asset;
                result.Add(new TextComponent
                {
                    Text = asset.FormatPriceWithCurrency(total, true),
                    PositionIndex = 0u,
                    ShowPriority = 0u
                });
                return result;
            }
        }

        /// <summary>
        /// True only when every member allows closing. An empty group gives true.
        /// </summary>
        public override bool AllowClose
        {
            get
            {
                var allowed = true;
                foreach (냤.ScalperPositionTool positionTool in this.낒넑냯)
                {
                    allowed &= positionTool.AllowClose;
                }
                return allowed;
            }
        }

        public ScalperPositionGroupTool(TradingObjectsRendererBase owner)
            : base(owner)
        {
        }

        public override void 낿()
        {
            // A single member keeps its own close behavior; only two or more use the shared
            // confirmation.
            if (this.낒넑냯.Count == 1)
            {
                this.낒넑냯[0].낿();
                return;
            }
            this.ConfirmCloseAll();
        }

        private void ConfirmCloseAll()
        {
            if (this.AllowClose)
            {
                TradingPlatform.PresentationLayer.Plugins.MessageBoxCallback messageBoxCallback = this.OnCloseAllConfirmation;
                TradingPlatform.PresentationLayer.Plugins.NotificatorExtensions.ShowConfirmation(
                    TradingPlatform.PresentationLayer.Plugins.Application.Instance.Notifications,
                    g.qf.낒냭(), messageBoxCallback, g.qf.낒너());
            }
        }

        private void OnCloseAllConfirmation(TradingPlatform.PresentationLayer.Plugins.MessageBoxResult result)
        {
            if (result != TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
            {
                return;
            }
            // The positions are listed and sorted on the UI thread before the task starts. Each
            // one is then closed in full, in sorted order. Results are not checked, so one failed
            // close does not stop the rest.
            var positions = this.낒넑냯.Select(tool => tool.Position).ToList();
            positions.Sort(this.ownerRenderer.냕());
            Task.Run(delegate
            {
                foreach (TradingPlatform.BusinessLayer.Position position in positions)
                {
                    var core = TradingPlatform.BusinessLayer.Core.Instance;
                    var param = new TradingPlatform.BusinessLayer.ClosePositionRequestParameters
                    {
                        Position = position,
                        CloseQuantity = position.Quantity
                    };
                    param.SendingSource = g.qf.냯냋();
                    core.ClosePosition(param);
                }
            });
        }
    }
}
