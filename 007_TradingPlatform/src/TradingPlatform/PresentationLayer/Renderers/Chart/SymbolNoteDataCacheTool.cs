/*
 * Configures a chart note drawing built on TextDataCacheTool: a note with an optional text area
 * placed above or below it, with its own fill and text colours. The constructor sets a 16-pixel
 * font, the localized note text and corner pens, and takes its default fill colour from the
 * selected application theme. The Settings getter removes the base layout and marker options and
 * adds note options under a shared Note separator. Most of the text-related options are enabled
 * only while the text-area switch is on. The setter runs the base setter first, then reads those
 * keys back, sending colour pairs through SetTextAreaColors.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using Constants = TradingPlatform.PresentationLayer.Plugins.Constants;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class SymbolNoteDataCacheTool : TextDataCacheTool
    {
        internal const string COLOR = "Color";
        internal const string IS_EXIST = "is_text_exist";
        internal const string FIX_AREA = "fix_text_area";
        internal const string TEXT_LOCATION = "text_location";
        internal const string SZ_AREA = "NoteTextArea";
        internal const string Marker = "Marker";
        #region Common

        public override DrawingType Type => DrawingType.NoteTextArea;

        public virtual string SymbolCode => string.Empty;

        /// <summary>
        /// en backs IsTextAreaExist, the only one of these three states with a public setter.
        /// TextLocation and IsTextShown change only through the constructor and the Settings
        /// setter.
        /// </summary>
        private bool en;
        private TextAreaLocation textLocation;
        private bool isShown;

        public bool IsTextAreaExist 
        { 
            get { return en; } 
            set { en = value; }
        }

        public TextAreaLocation TextLocation 
        { 
            get { return this.textLocation; } 
            private set { this.textLocation = value; } 
        }

        public bool IsTextShown 
        { 
            get { return isShown; } 
            private set { isShown = value; }
        }

        #endregion

        public SymbolNoteDataCacheTool()
            : base()
        {
            this.TextLocation = TextAreaLocation.Top;
            this.IsTextAreaExist = true;
            this.IsTextShown = false;
            // Keeps the family of the base font but replaces it with a 16-unit font measured in
            // pixels.
            this.Font = new Font(this.Font.FontFamily, 16, GraphicsUnit.Pixel);
            this.Text = loc._(Constants.Note);

            // Corner pens are grey and 2 wide; the highlighted variant is lighter.
            this.CornerPen = new Pen(Color.FromArgb(112, 112, 112), 2);
            this.CornerHighlightedPen = new Pen(Color.FromArgb(180, 180, 180), 2);

            // BorderPen is given the same Pen instance as Pen, so changes to that object show in
            // both.
            base.BorderPen = this.Pen;

            // The default fill follows the theme's secondary background colour, and the text
            // starts white.
            SetTextAreaColors(Application.Instance.Themes.SelectedTheme.SecondaryBackColor, Color.White);
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // One separator instance is shared by the note options so they form a single
                // group.
                var separator = new SettingItemSeparatorGroup(Constants.Note, 0);

                SettingsHolder sets = new SettingsHolder(settings);

                // remove some settings
                if (sets.TryGetValue(Constants.Layout, out var item))
                    settings.Remove(item);
                if (sets.TryGetValue(Constants.Marker, out var markerSetting))
                    settings.Remove(markerSetting);

                // add our settings
                settings.Add(new SettingItemColor(Constants.COLOR, Color, 35) 
                { 
                    Text = loc._(Constants.Color) 
                });
                settings.Add(new SettingItemBoolean(Constants.IS_EXIST, IsTextAreaExist, 40) 
                { 
                    Text = loc._(Constants.IsTextAreaExist),
                    SeparatorGroup = separator
                });
                // The relation enables this option only while the IS_EXIST boolean is true. The
                // same relation is attached below to the start X, note text, location and colour
                // options.
                settings.Add(new SettingItemBoolean(Constants.FIX_AREA, IsTextShown, 45) 
                { 
                    Text = loc._(Constants.IsTextAreaShown),
                    Relation = new SettingItemRelationEnability(Constants.IS_EXIST, true),
                    SeparatorGroup = separator
                });
                // Existing base items are moved to sort indices 50, 51 and 55. This puts them
                // after the two booleans at 40 and 45 and before the location selector at 60.
                if (sets.TryGetValue(Constants.StartX, out var startXsetting))
                {
                    startXsetting.Relation = new SettingItemRelationEnability(Constants.IS_EXIST, true);
                    startXsetting.SortIndex = 50;
                }
                if (sets.TryGetValue(Constants.OpacitySetting, out var opacitySetting))
                    opacitySetting.SortIndex = 51;
                if (sets.TryGetValue(Constants.Note, out var textSetting))
                {
                    textSetting.Relation = new SettingItemRelationEnability(Constants.IS_EXIST, true);
                    textSetting.SortIndex = 55;
                }
                // The preselected item carries the current TextLocation as its int value. Its
                // label is the literal string produced by nameof(Constants.Title).
                settings.Add(new SettingItemSelectorLocalized(Constants.TEXT_LOCATION, 
                    new SelectItem(nameof(Constants.Title), (int)this.TextLocation), 
                    new List<SelectItem>()
                    {
                        new SelectItem(Constants.Bottom, (int)TextAreaLocation.Botton),
                        new SelectItem(Constants.Top, (int)TextAreaLocation.Top)
                    },
                    60)
                {
                    Relation = new SettingItemRelationEnability(Constants.IS_EXIST, true),
                    Text = loc._(Constants.TEXT_LOCATION),
                    SeparatorGroup = separator
                });
                // The pair lists the fill colour first and the text colour second. The setter
                // reads Color1 as fill and Color2 as text to match this order.
                settings.Add(new SettingItemPairColor(Constants.TextColors, 
                     new PairColor(this.BackGroundBrush.Color, this.FontColor, loc._(Constants.Back), loc._(Constants.Note)), 65) 
                { 
                    Relation = new SettingItemRelationEnability(Constants.IS_EXIST, true),
                    Text = loc._(Constants.TextColor),
                    SeparatorGroup = separator
                });

                return settings;
            }
            
            set
            {
                // The base setter runs first; the keys below then override anything it applied to
                // the same properties.
                base.Settings = value;
                Dictionary<string, SettingItem> settings = new SettingsHolder(value);

                if (settings.TryGetValue(Constants.IS_EXIST, out var isExist))
                    this.IsTextAreaExist = (bool)isExist.Value;
                if (settings.TryGetValue(Constants.FIX_AREA, out var isShown))
                    this.IsTextShown = (bool)isShown.Value;
                // The local named loc holds the location setting item; the selected SelectItem's
                // int value is cast back to TextAreaLocation.
                if (settings.TryGetValue(Constants.TEXT_LOCATION, out var loc))
                    this.TextLocation = (TextAreaLocation)(((SelectItem)loc.Value).Value);
                if (settings.TryGetValue(Constants.TextColors, out var colors))
                {
                    var pair = (PairColor)colors.Value;
                    SetTextAreaColors(pair.Color1, pair.Color2);
                }
                // The COLOR item added at sort index 35 writes back to the drawing's Color
                // property.
                if (settings.TryGetValue(Constants.COLOR, out var clr))
                    this.Color = (Color)clr.Value;
            }
        }

        /// <summary>
        /// Each call assigns a new SolidBrush to BackGroundBrush rather than recolouring the
        /// existing one; FontColor is stored directly.
        /// </summary>
        internal override void SetTextAreaColors(Color fill, Color text)
        {
            this.BackGroundBrush = new SolidBrush(fill);
            this.FontColor = text;
        }
    }
}
