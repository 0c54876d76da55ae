/*
 * Moves a position's stop loss to break-even, either at a fixed pip offset or at an offset the
 * user picks. With a fixed offset, Execute calls BreakEven on the advanced trading operations from
 * a thread-pool task. With CustomOffset it opens the break-even plugin and hands it a callback
 * that runs BreakEven with whatever offset the plugin supplies. VisualName and Enabled also depend
 * on these settings and on netting type.
 */
using TradingPlatform.PresentationLayer.Plugins;
using System;
using System.Threading.Tasks;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class ModifySlToBreakevenChartCommand : IChartCommand
    {
        private Position _position;
        private int _offset;
        private bool _customOffset;
        /// <summary>
        /// Offset is publicly settable, so the label and a non-custom Execute use whatever value is
        /// current at call time.
        /// </summary>
        public int Offset
        {
            get => _offset;
            set => _offset = value;
        }

        private bool CustomOffset
        {
            get => _customOffset;
            set => _customOffset = value;
        }

        public ModifySlToBreakevenChartCommand(Position position, int offset, bool customOffset = false)
        {
            _position = position;
            Offset = offset;
            CustomOffset = customOffset;
        }

        public bool Visible => true;

        public bool Enabled
        {
            get
            {
                if (_position == null)
                {
                    return false;
                }

                // With partial netting on either the symbol or the account, permission comes from
                // the allowed-operations set. Otherwise the command is enabled only when the
                // position already has a stop loss to move.
                if (_position.Symbol.NettingType == NettingType.PartialNetting || _position.Account.NettingType == NettingType.PartialNetting)
                {
                    return TradingOperationsProcessor.GetAllowedOperationsFor(_position.Symbol, _position.Account).AllowBreakEven;
                }

                return _position.StopLoss != null;
            }
        }

        public string VisualName
        {
            get
            {
                // Custom mode has its own label. Offset 0 shows the plain label, and Offset 3, for
                // example, appends " + 3 pips".
                if (CustomOffset)
                {
                    return loc._(ResLocalizer.LocalizedResourceTradingMenuSlBreaekvenCount, null,
                        ResLocalizer.LocalizedResourceFormTradingOperations);
                }

                if (Offset == 0)
                {
                    return loc._(ResLocalizer.LocalizedResourceTradingMenuSlBreaekven, null,
                        ResLocalizer.LocalizedResourceFormTradingOperations);
                }

                return
                    $"{loc._(ResLocalizer.LocalizedResourceTradingMenuSlBreaekven, null, ResLocalizer.LocalizedResourceFormTradingOperations)} + {Offset} pips";
            }
        }

        public void Execute()
        {
            // Captured locally so the plugin callback and tasks keep the position after Dispose
            // clears the field.
            var position = _position;
            if (CustomOffset)
            {
                // The marker is the position id, or null if the position is already gone. The
                // callback's int argument becomes the break-even offset.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = PluginAlias.ModifySlToBreakeven, Marker = position?.Id,
                    Parameters = new PluginParameters(PluginParameterName.SenderPositionsFunc, new Action<int>((a) =>
                    {
                        Task.Run(() =>
                            Core.Instance.AdvancedTradingOperations.BreakEven(position, a,
                                ResLocalizer.LocalizedResourceCancelSlBreakeven));
                    }))
                });
            }
            else
            {
                Task.Run(() =>
                    Core.Instance.AdvancedTradingOperations.BreakEven(position, Offset,
                        ResLocalizer.LocalizedResourceCancelSlBreakeven));
            }
        }

        public void Dispose() => _position = null;
    }
}
