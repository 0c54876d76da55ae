/*
 * Holds the state of a two-point regression channel drawing: upper and lower deviation offsets,
 * the price type it reads, pens for the two band lines, and translucent brushes for the areas
 * above and below. The Settings and ContextSettings getters add these values to the base list.
 * Their setters first pass the list to the base, then read these keys back. Changing a band colour
 * or a line style through its property setter rebuilds the matching brush or pen. The full
 * Settings setter also sets needRecalculate, which is already true after construction;
 * ContextSettings calls SettingsChanged instead.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

using TradingPlatform.PresentationLayer.Renderers.Chart;
using Constants = TradingPlatform.PresentationLayer.Plugins.Constants;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class RegressionChanelDataCacheTool : DataCacheTool
    {
        /// <summary>
        /// Starts true in InitBlock and is set true again by every Settings assignment; nothing in
        /// this class clears it.
        /// </summary>
        public bool needRecalculate;
        /// <summary>
        /// Regression coefficients kept next to the recalculation flag; this class never assigns
        /// them.
        /// </summary>
        public LinearRegressionCoefficients coef;

        public Pen DownLinePen;
        public Pen UpLinePen;

        public override DrawingType Type => DrawingType.RegressionChanel;

        private LineStyle upLineStyle;
        private LineStyle downLineStyle;

        private LineStyle UpLineStyle
        {
            get
            {
                return this.upLineStyle;
            }
            set
            {
                // The equality check means ProcessPen runs only when the style really differs, and
                // the pen it returns replaces UpLinePen.
                if (value == this.upLineStyle) return;
                this.upLineStyle = value;
                this.UpLinePen = Utils.ProcessPen(this.UpLinePen, this.upLineStyle);
            }
        }
        private LineStyle DownLineStyle
        {
            get
            {
                return this.downLineStyle;
            }
            set
            {
                // Same rule as UpLineStyle: a new style is handed to ProcessPen, and its result
                // replaces DownLinePen.
                if (value == this.downLineStyle) return;
                this.downLineStyle = value;
                this.DownLinePen = Utils.ProcessPen(this.DownLinePen, this.downLineStyle);
            }
        }

        /// <summary>
        /// Band offsets for the channel. The editor requires the upper one to be at least 1 and the
        /// lower one at most -1, which matches the defaults of 1 and -1 set in InitBlock.
        /// </summary>
        public int UpperDeviation;
        public int LowerDeviation;

        public PriceType PriceType;

        private Color _UpBrushColor;
        private Color _DownBrushColor;
        public Brush UpBrush;
        public Brush DownBrush;

        public Color UpBrushColor
        {
            get => this._UpBrushColor;
            set
            {
                if (this._UpBrushColor == value) return;

                this._UpBrushColor = value;

                // The old brush is disposed before it is replaced. The null-conditional covers the
                // first assignment from InitBlock, when no brush exists yet.
                this.UpBrush?.Dispose();

                this.UpBrush = new SolidBrush(this._UpBrushColor);
            }
        }

        public Color DownBrushColor
        {
            get => this._DownBrushColor;
            set
            {
                if (this._DownBrushColor == value) return;

                this._DownBrushColor = value;

                // Same dispose-then-recreate order as UpBrushColor, so only one down brush is held
                // at a time.
                this.DownBrush?.Dispose();

                this.DownBrush = new SolidBrush(this._DownBrushColor);
            }
        }

        public override int MinPointsCount => 2;

        public RegressionChanelDataCacheTool() : base()
        {
            
            this.InitPoints(2);

            this.InitBlock();
        }

        protected override void InitBlock()
        {
            base.InitBlock();
            // ColorAlpha must be set before the brush colours below, because Color.FromArgb builds
            // it into their ARGB values. An alpha of 50 out of 255 gives fills about 20% opaque.
            this.ColorAlpha = 50;
            this.IsBackground = true;
            // Both pens are created here before their widths are set to 2 at the end of the block;
            // they start red and solid.
            this.DownLinePen = new Pen(Color.Red);
            this.UpLinePen = new Pen(Color.Red);
            this.UpBrushColor = Color.FromArgb(this.ColorAlpha, Color.Blue);
            this.DownBrushColor = Color.FromArgb(this.ColorAlpha, Color.Red);
            this.UpperDeviation = 1;
            this.LowerDeviation = -1;
            this.needRecalculate = true;
            this.DownLinePen.Width = 2;
            this.UpLinePen.Width = 2;
        }

        /// <summary>
        /// TopColor and BottomColor go through the brush colour properties, so assigning either one
        /// also rebuilds its brush.
        /// </summary>
        public Color TopColor
        {
            get { return this.UpBrushColor; }
            set { this.UpBrushColor = value; }
        }

        public Color BottomColor
        {
            get { return this.DownBrushColor; }
            set { this.DownBrushColor = value; }
        }

        public override IList<SettingItem> ContextSettings
        {
            get
            {
                var settings = base.ContextSettings;

                SettingsHolder settingProps = new SettingsHolder(settings);

                // The context list drops the base text setting and offers only the two fill
                // colours, both at sort index 0.
                if (settingProps.TryGetValue(Constants.Text, out var textSetting))
                    settings.Remove(textSetting);

                settings.Add(new SettingItemColor(Constants.TopColor, this.UpBrushColor, 0)
                {
                    Text = loc._(Constants.TopColor)
                });

                settings.Add(new SettingItemColor(Constants.BottomColor, this.DownBrushColor, 0)
                {
                    Text = loc._(Constants.BottomColor),
                });
                return settings;
            }

            set
            {
                // The base setter handles its own keys first. Then only the two colour keys are
                // read, and SettingsChanged is called; needRecalculate is left untouched.
                base.ContextSettings = value;

                Dictionary<string, SettingItem> settingProps = new SettingsHolder(value);

                if (settingProps.TryGetValue(Constants.TopColor, out var temp))
                    this.UpBrushColor = (Color)temp.Value;
                if (settingProps.TryGetValue(Constants.BottomColor, out temp))
                    this.DownBrushColor = (Color)temp.Value;

                this.SettingsChanged();
                
            }
        }
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                SettingsHolder settingProps = new SettingsHolder(settings);

                if (settingProps.TryGetValue(Constants.Text, out var textSetting))
                {
                    // The base text setting is relabelled as the title and given sort index 6.
                    // This places it between the upper line at 5 and the lower line at 7.
                    textSetting.Text = loc._(Constants.Title);
                    textSetting.SortIndex = 6;
                }

                settings.Add(new SettingItemInteger(Constants.UpperDeviation, this.UpperDeviation, 2)
                {
                    Text = loc._(Constants.UpperDeviation),
                    Minimum = 1
                });

                settings.Add(new SettingItemInteger(Constants.LowerDeviation, this.LowerDeviation, 3)
                {
                    Text = loc._(Constants.LowerDeviation),
                    Maximum = -1
                });

                // Each option carries its PriceType enum value as an int. GetItemByValue
                // preselects the current one, and the setter casts the selected value back to
                // PriceType.
                var priceTypes = new List<SelectItem>()
                {
                    new SelectItem(loc._(Constants.Open), (int)PriceType.Open),
                    new SelectItem(loc._(Constants.Close), (int)PriceType.Close),
                    new SelectItem(loc._(Constants.High), (int)PriceType.High),
                    new SelectItem(loc._(Constants.Low), (int)PriceType.Low),
                    new SelectItem(loc._(Constants.Median), (int)PriceType.Median),
                    new SelectItem(loc._(Constants.Typical), (int)PriceType.Typical),
                    new SelectItem(loc._(Constants.Weighted), (int)PriceType.Weighted),
                };

                settings.Add(new SettingItemSelectorLocalized(Constants.PriceType, priceTypes.GetItemByValue((int)PriceType), priceTypes, 4)
                {
                    Text = loc._(Constants.PriceTypeSetting)
                });

                // The pen width is truncated to int for LineOptions, so a width of 2.5 appears as
                // 2 and comes back as 2 on assignment.
                settings.Add(new SettingItemLineOptions(Constants.UpperLine, new LineOptions()
                {
                    Color = this.UpLinePen.Color,
                    LineStyle = this.UpLineStyle,
                    Width = (int)this.UpLinePen.Width,
                    WithCheckBox = false,
                }, 5)
                {          
                    Text = loc._(Constants.UpperLine)
                });

                settings.Add(new SettingItemLineOptions(Constants.LowerLine, new LineOptions()
                {
                    Color = this.DownLinePen.Color,
                    LineStyle = this.DownLineStyle,
                    Width = (int)this.DownLinePen.Width,
                    WithCheckBox = false,
                }, 7)
                {
                    Text = loc._(Constants.LowerLine)
                });

                settings.Add(new SettingItemColor(Constants.TopColor, this.UpBrushColor, 8)
                {
                    Text = loc._(Constants.TopColor)
                });

                settings.Add(new SettingItemColor(Constants.BottomColor, this.DownBrushColor, 9)
                {
                    Text = loc._(Constants.BottomColor),
                });

                return settings;
            }

            set
            {
                // The base setter runs first, so its keys are applied before the channel-specific
                // ones below.
                base.Settings = value;

                Dictionary<string, SettingItem> settingProps = new SettingsHolder(value);

                if (settingProps.TryGetValue(Constants.UpperDeviation, out var temp))
                    this.UpperDeviation = (int)temp.Value;
                if (settingProps.TryGetValue(Constants.LowerDeviation, out temp))
                    this.LowerDeviation = (int)temp.Value;
                if (settingProps.TryGetValue(Constants.PriceType, out temp))
                    this.PriceType = (PriceType)((SelectItem)temp.Value).Value;
                // The width is written after the style, so it lands on whichever pen UpLinePen
                // holds once ProcessPen has run.
                if (settingProps.TryGetValue(Constants.UpperLine, out temp))
                {
                    var lineSetting = (LineOptions)temp.Value;
                    this.UpLinePen.Color = lineSetting.Color;
                    this.UpLineStyle = lineSetting.LineStyle;
                    this.UpLinePen.Width = lineSetting.Width;
                }
                if (settingProps.TryGetValue(Constants.LowerLine, out temp))
                {
                    // The same sequence as the upper line is applied to DownLinePen: colour, then
                    // style through the property, then width.
                    var lineSetting = (LineOptions)temp.Value;
                    this.DownLinePen.Color = lineSetting.Color;
                    this.DownLineStyle = lineSetting.LineStyle;
                    this.DownLinePen.Width = lineSetting.Width;
                }
                // If the base colour, dash style or thickness keys are present, they are applied
                // to DownLinePen after the LowerLine block and so override its values.
                if (settingProps.TryGetValue(Constants.Color, out temp))
                    this.DownLinePen.Color = (Color)temp.Value;
                if (settingProps.TryGetValue(Constants.DashStyle, out temp))
                    this.DownLinePen.DashStyle = (System.Drawing.Drawing2D.DashStyle)temp.Value;
                if (settingProps.TryGetValue(Constants.Thickness, out temp))
                    this.DownLinePen.Width = (int)(temp.Value);

                if (settingProps.TryGetValue(Constants.TopColor, out temp))
                    this.UpBrushColor = (Color)temp.Value;
                if (settingProps.TryGetValue(Constants.BottomColor, out temp))
                    this.DownBrushColor = (Color)temp.Value;

                // Every Settings assignment marks the channel for recalculation, even when no
                // channel parameter changed.
                this.needRecalculate = true;
            }
        }
    }
}
