/*
 * Turns theme colors and fonts into CSS-ready CellStyle objects for matrix headers and value
 * cells. Value cells are colored by five ordered ColorRelation bands spanning -1 to 1, from
 * strongest negative to strongest positive, and GetLevelStyle picks a band by value. Most style
 * setters raise OnCellStyleChanged with a CellStyleHelperEventArgs flag that tells listeners which
 * part changed, and TableView forwards this as its own view-changed event. Theme colors are read
 * once, in the constructor.
 */
namespace CorrelationMatrixPanel.Views
{
    using StatMatrixPanel.PeriodManager;
    using StatMatrixPanel.Views;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>
    /// Stores styles for string displaying. 
    /// </summary>
    internal sealed class CellColor
    {
        /// <summary>
        /// Colors are kept as System.Drawing colors and are only turned into CSS strings when a
        /// style is built.
        /// </summary>
        public CellColor(Color textColor, Color backColor)
        {
            this.TextColor = textColor;
            this.BackColor = backColor;
        }

        public Color TextColor { get; set; }
        public Color BackColor { get; set; }
    }

    /// <summary>
    /// Stores relations of value to cell text and back color.
    /// </summary>
    internal sealed class ColorRelation
    {
        /// <summary>
        /// The numeric bounds are fixed after construction, while CellColor can be replaced through
        /// the Level setters.
        /// </summary>
        public ColorRelation(CellColor cellColor, Relation<double> relation)
        {
            this.CellColor = cellColor;
            this.Relation = relation;
        }   

        public CellColor CellColor { get; set; }
        public Relation<double> Relation { get; }
    }

    /// <summary>
    /// Notifies that style was changed.
    /// </summary>
    internal class CellStyleHelperEventArgs : EventArgs
    {
        /// <summary>
        /// Each raised event sets only the one flag that matches the setter which raised it.
        /// </summary>
        public bool IsHeatmapChanged { get; set; } = false;
        public bool IsHeaderChanged { get; set; } = false;
        public bool IsActiveCellColor { get; set; } = false;
        public bool IsDeleteCellColor { get; set; } = false;
    }

    /// <summary>
    /// Helps displaying values according to heat map rules. E.g. positive data with green, negative - with red, regarding to theme color.
    /// </summary>
    internal sealed class CellStyleHelper
    {
        private Font heatmapFont;
        private Font headerFont;

        private CellColor headerCellColor;
        private CellColor activeHeaderColor;
        private CellColor deleteHeaderColor;

        /// <summary>
        /// Index order matters: Level1 to Level5 map to slots 0 to 4, and the fallback search in
        /// GetLevelStyle relies on the bands being sorted by ascending MaxRange.
        /// </summary>
        private readonly ColorRelation[] colorRelations;
        private readonly Dictionary<Color, Relation<double>> relation;

        internal event EventHandler OnCellStyleChanged;
        public Font HeatmapFont
        {
            get => heatmapFont;
            set
            {
                heatmapFont = value;
                OnCellStyleChanged?.Invoke(this, new CellStyleHelperEventArgs() { IsHeatmapChanged = true });
            }
        }
        
        public Font HeaderFont
        {
            get => headerFont;
            set
            {
                headerFont = value;
                OnCellStyleChanged?.Invoke(this, new CellStyleHelperEventArgs() { IsHeaderChanged = true });
            }
        }

        /// <summary>
        /// Unlike the other color properties, assigning this one raises no change event, so
        /// listeners are not told to redraw.
        /// </summary>
        public CellColor NotApplicableCellColor { get; set; }

        public CellColor HeaderCellColor
        {
            get => headerCellColor;
            set
            {
                headerCellColor = value;

                OnCellStyleChanged.Invoke(this, new CellStyleHelperEventArgs() { IsHeaderChanged = true });             
            }
        }
        public CellColor ActiveCellColor
        {
            get => activeHeaderColor;
            set
            {
                activeHeaderColor = value;

                OnCellStyleChanged.Invoke(this, new CellStyleHelperEventArgs() {IsActiveCellColor = true });
            }
        }
        public CellColor DeleteCellColor
        {
            get => deleteHeaderColor;
            set
            {
                deleteHeaderColor = value;

                OnCellStyleChanged.Invoke(this, new CellStyleHelperEventArgs() { IsDeleteCellColor = true });
            }
        }

        /// <summary>
        /// The Level setters replace only the band's CellColor; its numeric bounds stay as set in
        /// the constructor.
        /// </summary>
        public CellColor Level1_CellColor
        {
            get => this.colorRelations[0].CellColor;
            set
            {
                this.colorRelations[0].CellColor = value;
                OnCellStyleChanged?.Invoke(this, new CellStyleHelperEventArgs() { IsHeatmapChanged = true });
            }
        }
        public CellColor Level2_CellColor
        {
            get => this.colorRelations[1].CellColor;
            set
            {
                this.colorRelations[1].CellColor = value;
                OnCellStyleChanged?.Invoke(this, new CellStyleHelperEventArgs() { IsHeatmapChanged = true });
            }
        }
        public CellColor Level3_CellColor
        {
            get => this.colorRelations[2].CellColor;
            set
            {
                this.colorRelations[2].CellColor = value;
                OnCellStyleChanged?.Invoke(this, new CellStyleHelperEventArgs() { IsHeatmapChanged = true });
            }
        }
        public CellColor Level4_CellColor
        {
            get => this.colorRelations[3].CellColor;
            set
            {
                this.colorRelations[3].CellColor = value;
                OnCellStyleChanged?.Invoke(this, new CellStyleHelperEventArgs() { IsHeatmapChanged = true });
            }
        }
        public CellColor Level5_CellColor
        {
            get => this.colorRelations[4].CellColor;
            set
            {
                this.colorRelations[4].CellColor = value;
                OnCellStyleChanged?.Invoke(this, new CellStyleHelperEventArgs() { IsHeatmapChanged = true });
            }
        }        

        /// <summary>
        /// Theme colors are captured here once, so a later theme switch does not update them unless
        /// the properties are assigned again.
        /// </summary>
        public CellStyleHelper()
        {
            this.headerFont = new Font("Tahoma", 10, FontStyle.Regular);
            this.headerCellColor = new CellColor(Application.Instance.Themes.SelectedTheme.SecondaryTextColor, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            this.activeHeaderColor = new CellColor(Application.Instance.Themes.SelectedTheme.AccentTextColor, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            this.deleteHeaderColor = new CellColor(Application.Instance.Themes.SelectedTheme.DangerColor, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            this.NotApplicableCellColor = new CellColor(Application.Instance.Themes.SelectedTheme.SecondaryTextColor, Application.Instance.Themes.SelectedTheme.MiddleBackColor);
            var NEGATIVE_COLOR = Application.Instance.Themes.SelectedTheme.DangerColor;
            var WARNING_COLOR = Application.Instance.Themes.SelectedTheme.WarningColor;
            var POSITIVE_COLOR = Application.Instance.Themes.SelectedTheme.SuccessColor;
                                  
            this.heatmapFont = new Font("Tahoma", 12, FontStyle.Regular);

            // Bands are [-1, -0.6], [-0.601, -0.2], [-0.201, 0.199], [0.2, 0.599] and [0.6, 1]. On
            // the negative side, neighbouring bands overlap by 0.001; on the positive side, small
            // gaps remain, such as between 0.199 and 0.2. GetLevelStyle resolves both cases. A
            // background alpha of 35 marks the two strongest bands and 15 marks the others, over
            // the same hue as the text.
            this.colorRelations = new ColorRelation[5];
            this.colorRelations[0] = new ColorRelation(new CellColor(NEGATIVE_COLOR, Color.FromArgb(35, NEGATIVE_COLOR)), new Relation<double>(-1.000, -0.600));
            this.colorRelations[1] = new ColorRelation(new CellColor(NEGATIVE_COLOR, Color.FromArgb(15, NEGATIVE_COLOR)), new StatMatrixPanel.PeriodManager.Relation<double>(-0.601, -0.200));
            this.colorRelations[2] = new ColorRelation(new CellColor(WARNING_COLOR, Color.FromArgb(15, WARNING_COLOR)), new StatMatrixPanel.PeriodManager.Relation<double>(-0.201, 0.199));
            this.colorRelations[3] = new ColorRelation(new CellColor(POSITIVE_COLOR, Color.FromArgb(15, POSITIVE_COLOR)), new StatMatrixPanel.PeriodManager.Relation<double>(0.2, 0.599));
            this.colorRelations[4] = new ColorRelation(new CellColor(POSITIVE_COLOR, Color.FromArgb(35, POSITIVE_COLOR)), new StatMatrixPanel.PeriodManager.Relation<double>(0.6, 1.000));
        }

        /// <summary>
        /// Gets style as css for cell ccording to the current value.
        /// </summary>
        public CellStyle GetLevelStyle(double value)
        {
            // Font fields are rebuilt from HeatmapFont on every call. Regular becomes "normal",
            // any other style becomes the FontStyle name such as "Bold", and the size gets a "px"
            // suffix, so 12 becomes "12px".
            CellStyle tcs = new CellStyle()
            {
                 FontFamily = this.HeatmapFont.FontFamily.Name,
                 FontWeight = this.HeatmapFont.Style == FontStyle.Regular ? "normal" : this.HeatmapFont.Style.ToString(),
                 FontSize = Convert.ToString(this.HeatmapFont.Size) + "px"
            };
            
            // double.NaN.Equals returns true for NaN, whereas value == double.NaN is always false.
            // NaN cells get the not-applicable colors.
            if (double.NaN.Equals(value))
            {
                tcs.TextColor = ColorToRGBAForCSS(this.NotApplicableCellColor.TextColor);
                tcs.BackColor = ColorToRGBAForCSS(this.NotApplicableCellColor.BackColor);
                return tcs;
            }

            // Array.Find returns the first match, so a value inside an overlap, such as -0.6005,
            // takes the lower band (slot 0).
            var relation = Array.Find(this.colorRelations, l => value >= l.Relation.MinRange && value <= l.Relation.MaxRange);

            // A value in a gap or outside [-1, 1] takes the first band whose MaxRange is not below
            // it, or the last band if there is none. For example, 0.1995 gives slot 3, -1.5 gives
            // slot 0 and 1.2 gives slot 4.
            if (relation == null)
            {
                //Set the nearest level color for values outside all ranges
                relation = Array.Find(this.colorRelations, l => value <= l.Relation.MaxRange) ?? this.colorRelations[this.colorRelations.Length - 1];
            }
            
            tcs.TextColor =  ColorToRGBAForCSS(relation.CellColor.TextColor);
            tcs.BackColor =  ColorToRGBAForCSS(relation.CellColor.BackColor);

            return tcs;
        }

        /// <summary>
        /// Gets header style.
        /// </summary>
        public CellStyle GetHeaderStyle()
        {
            // Uses the same font mapping as GetLevelStyle, but with HeaderFont and
            // HeaderCellColor; the active and delete colors are not applied here.
            CellStyle tcs = new CellStyle()
            {
                FontFamily = this.HeaderFont.FontFamily.Name,
                FontWeight = this.HeaderFont.Style == FontStyle.Regular ? "normal" : this.HeaderFont.Style.ToString(),
                FontSize = Convert.ToString(this.HeaderFont.Size) + "px",
                TextColor = ColorToRGBAForCSS(this.HeaderCellColor.TextColor),
                BackColor = ColorToRGBAForCSS(this.HeaderCellColor.BackColor)
            };

            return tcs;
        }

        /// <summary>
        /// Converts Cell Color.TextColor or BackColor to css string.
        /// </summary>
        /// <param name="c"></param>
        /// <returns></returns>
        public static string ColorToRGBAForCSS(Color c)
        {
            // Alpha is scaled from 0–255 to 0–1 and formatted with the invariant culture, so the
            // decimal separator is always a dot. For example, Color.FromArgb(35, 255, 0, 0) yields
            // "rgba(255,0,0,0.137…)".
            return $"rgba({c.R},{c.G},{c.B},{(c.A / 255d).ToString(System.Globalization.CultureInfo.InvariantCulture)})";
        }
    }
}
