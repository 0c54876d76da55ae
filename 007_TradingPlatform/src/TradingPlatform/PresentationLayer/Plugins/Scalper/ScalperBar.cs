/*
 * Draws a temporary status banner over the scalper ladder and turns Alt-wheel and Ctrl-wheel
 * gestures into changes on the ladder model. ProcessMouseWheel writes the custom tick size or the
 * price-cut digit count into the DOMDataModelBase, stores a caption in _barText and sets
 * _barTimeOffset to 4. TickAsync counts that down, and Draw shows the banner while it is positive.
 * The reduce-only, mark-price and VWAP-loading states override the caption and keep the banner
 * visible regardless of the countdown. The font is created, and both colors are assigned, only in
 * OnThemeChanged.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper;

internal class ScalperBar : RendererBase
{
    private readonly ColorResource _previewBarColor;
    private readonly ColorResource _barTextColor;
    private readonly StringFormat _textFormat;
    private Font _font;

    private readonly IModifierKeys _modifierKeys;
    /// <summary>
    /// Yields 0 (no modifier) when no IModifierKeys was supplied, so wheel events then go to the
    /// base handler.
    /// </summary>
    protected NativeModifierKeys ModifierKeys => _modifierKeys?.ModifierKeys ?? 0;

    /// <summary>
    /// Multipliers of the symbol's tick size in a 1-2-5 progression. Index 0 (multiplier 1) means
    /// the native tick and switches the custom tick size off.
    /// </summary>
    private readonly double[] _customTickValues = [1, 2, 5, 10, 20, 50, 100, 200, 500, 1000, 2000, 5000, 10000, 20000, 50000, 100000, 200000, 500000, 1000000, 2000000, 5000000, 10000000, 20000000, 50000000, 100000000, 200000000, 500000000, 1000000000, 2000000000, 5000000000, 10000000000];
    /// <summary>
    /// Position in _customTickValues, which ProcessMouseWheel keeps between 0 and the last index.
    /// </summary>
    private int _customTickIndex;
    /// <summary>
    /// Number of remaining TickAsync calls for which the banner stays visible after a wheel
    /// gesture.
    /// </summary>
    private int _barTimeOffset;
    private string _barText;

    public ScalperBar(ScalperGeneralSettings settings, DOMDataModelBase model, IModifierKeys modifierKeys)
        : base(settings, model)
    {
        _textFormat = new StringFormat
        {
            Alignment = StringAlignment.Center,
            LineAlignment = StringAlignment.Center,
            FormatFlags = StringFormatFlags.NoWrap
        };
        _modifierKeys = modifierKeys;

        _previewBarColor = new ColorResource();
        _barTextColor = new ColorResource();
    }

    public override void Draw(Graphics gr)
    {
        try
        {
            var gm = GetModel<DOMDataModelBase>();
            int top = 40;
            if (_barTimeOffset > 0 || gm.ReduceOnlyMode || gm.MarkPriceMode || gm.IsVwapLoading)
            {
                string text = string.Empty;
                // Reduce-only takes precedence over every other caption. Its wording depends on
                // whether the once-per-period rule currently allows trading for this account and
                // symbol.
                if (gm.ReduceOnlyMode)
                    text = loc._(Core.Instance.RulesManager.IsAllowed([RulesManager.OncePerPeriodRuleId], gm.Account, gm.Symbol).Status == TradingOperationStatus.Allowed ? Strings.ScalperOnlyReducePositionIsOpened : Strings.ScalperLimitedPositionIsOpened)!;
                else if (gm.MarkPriceMode)
                    text = loc._(Strings.MarkPriceLabel)!;
                else if (gm.IsVwapLoading)
                    text = loc._(Strings.VwapBarLoadingLabel)!;
                else
                    text = _barText;

                // The banner width is the measured text width plus 20 pixels of padding. The
                // banner is drawn at x 20 and y 40 with a fixed height of 20.
                int barWidth = (int)gr.MeasureString(text, _font).Width + 20;

                var preview = new Rectangle(20, top, barWidth, 20);
                gr.FillRectangle(_previewBarColor.Brush, preview);
                gr.DrawString(text, _font, _barTextColor.Brush, preview, _textFormat);
            }
        }
        catch (Exception e)
        {
            // Drawing failures are logged and swallowed instead of propagating out of the render
            // pass.
            Core.Instance.Loggers.Log(e);
        }
    }

    public override bool ProcessMouseWheel(ScalperMouseNativeEventArgs e)
    {
        try
        {
            if (ModifierKeys == NativeModifierKeys.Alt)
            {
                // A standard wheel notch reports a Delta of 120, so each notch moves one step, and
                // integer division drops any partial delta under 120. For example, three notches
                // up (360) move index 2 to index 5.
                _customTickIndex += e.Delta / 120;

                if (_customTickIndex < 0)
                {
                    _customTickIndex = 0;
                }

                if (_customTickIndex > _customTickValues.Length - 1)
                {
                    _customTickIndex = _customTickValues.Length - 1;
                }

                bool use = _customTickIndex != 0;
                // Example: index 3 with a TickSize of 0.25 gives 10 × 0.25 = 2.5. The caption
                // prints the value cast to decimal.
                double customTickSize = _customTickValues[_customTickIndex] * Model.Symbol.TickSize;

                ((DOMDataModelBase)Model).UseCustomTickSize = use;
                ((DOMDataModelBase)Model).CustomTickSize = customTickSize;

                _barText = $"{loc._(Strings.ScalperSetCustomTickSize)}: {(decimal)customTickSize}";

                // Keeps the caption on screen for four TickAsync calls.
                _barTimeOffset = 4;
                e.NeedRecalculateItems = true;
                e.NeedRedraw = true;

                // Resets the model scale after the tick size changes. The flags set above ask the
                // caller to recalculate items and repaint.
                GetModel<DOMDataModelBase>().ResetScale();

                // Returns true without calling the base handler.
                return true;
            }
            else if (ModifierKeys == NativeModifierKeys.Ctrl)
            {
                var offset = e.Delta / 120;

                var gm = (DOMDataModelBase)Model;
                // Each notch adds or removes one cut digit. A result of 0 or below clamps to 0 and
                // turns CutPrice off; for example, 1 digit plus one notch down (-120) gives 0, and
                // the caption shows Off.
                gm.CutDigitsCount += offset;

                if (gm.CutDigitsCount <= 0)
                {
                    gm.CutPrice = false;
                    gm.CutDigitsCount = 0;
                }
                else
                {
                    gm.CutPrice = true;
                }

                _barText = $"{loc._(Strings.ScalperOffset)}: {(gm.CutDigitsCount == 0 ? (object)loc._(Strings.Off) : gm.CutDigitsCount)}";
                _barTimeOffset = 4;
                e.NeedRecalculateItems = true;
                e.NeedRedraw = true;

                GetModel<DOMDataModelBase>().ResetScale();

                return true;
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
        // Reached when neither branch matched or after a logged exception, which leaves ordinary
        // wheel handling to the base class.
        return base.ProcessMouseWheel(e);
    }

    public override void OnThemeChanged()
    {
        base.OnThemeChanged();

        _previewBarColor.Color = global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor;
        _barTextColor.Color = global::TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        // The colors follow the selected theme's accent and primary text colors. The 12-pixel font
        // exists only after this method has run once, so Draw depends on a prior theme change.
        _font = new Font(FontResources.BigFontFamilyName, 12f, GraphicsUnit.Pixel);
    }

    public override void TickAsync()
    {
        if (_barTimeOffset > 0)
        {
            // Counts down only. The banner disappears when the count reaches 0, unless a model
            // state keeps it shown.
            _barTimeOffset--;
        }

        base.TickAsync();
    }
}
