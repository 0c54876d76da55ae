using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.VolumeAnalysis.ColorSchemas.Base
{
    /// <summary>
    /// Represents implementation that creates visual style for fonts and rectangles on chart with options <br />
    /// </summary>
    internal class ColorSchemaDeltaBase : ColorSchemaTwoColorsBase
    {
        /// <summary>
        /// Default Id, so delta settings are named apart from the base schema's Default prefix.
        /// </summary>
        private const string _deltaCustomColoringLevelKey = "Delta";

        /// <summary>
        /// Create instanse and set <see cref="CustomColoringLevel"/>s options
        /// </summary>
        public ColorSchemaDeltaBase(string id = _deltaCustomColoringLevelKey) : base(id)
        {
        }

        /// <summary>
        /// Create instanse and set <see cref="CustomColoringLevel"/>s options <br />
        /// Works with different plus and minus color custom levels
        /// </summary>
        public ColorSchemaDeltaBase(List<RendereringPairColorsItem> secondColoringLevels, List<RendereringPairColorsItem> firstColoringLevels, string id = _deltaCustomColoringLevelKey) : base(secondColoringLevels, firstColoringLevels, id)
        {
        }

        /// <summary>
        /// Get current right color on mouse passed prise and value
        /// </summary>
        internal override Color GetRightColor(long dateTimeOffsetTicks, double value, double totalMaxVolume, int numericPrecision = 0)
        {
            var checkedCustomLevel = this.GetCustomLevel(dateTimeOffsetTicks, value, totalMaxVolume, numericPrecision);
            if (checkedCustomLevel != null)
            {
                return checkedCustomLevel.RightColor;
            }

            // Without a matching level, zero and positive deltas take the first background and
            // negative ones the second.
            if (value >= 0)
            {
                return this.DefaultFirstBackColor;
            }
              
            return this.DefaultSecondBackColor;   

        }

        /// <summary>
        /// Get current <see cref="VolumeProfileCustomColoringLevel"/> on mouse passed prise and value <br/>
        /// Has to be used in <see cref="GetRightColor(long, double, double, int)"/>
        /// </summary>
        internal override VolumeProfileCustomColoringLevel GetCustomLevel(long dateTimeOffsetTicks, double value, double totalMaxVolume, int numericPrecision)
        {
            VolumeProfileCustomColoringLevel valueCustomColoringLevel = null;

            // Positive deltas use the first level set; zero and negative use the second. Zero
            // therefore falls in the second set here, while GetRightColor sends zero to the first
            // default color.
            if (value > 0)
            {
                foreach (var item in this._coloringLevels[DefaultsNamesHelper.FirstColoringLevelsKey])
                {
                    if (item.Level.IsChecked)
                    {
                        if (item.SessionsContainer == null || item.SessionsContainer.ContainsDate(dateTimeOffsetTicks))
                        {
                            double checkedValue = GetNecessaryValue(item.Level, totalMaxVolume);

                            // Highest-Value level whose threshold is reached wins, as in the base
                            // schema.
                            if (value >= checkedValue && (valueCustomColoringLevel == null || valueCustomColoringLevel.Value < item.Level.Value))
                            {
                                valueCustomColoringLevel = item.Level;
                            }
                        }
                    }
                }
            }
            else
            {
                foreach (var item in this._coloringLevels[DefaultsNamesHelper.SecondColoringLevelsKey])
                {
                    if (item.Level.IsChecked)
                    {
                        if (item.SessionsContainer == null || item.SessionsContainer.ContainsDate(dateTimeOffsetTicks))
                        {
                            double checkedValue = GetNecessaryValue(item.Level, totalMaxVolume);

                            // Negative deltas are compared by magnitude, so a threshold works the
                            // same whether it is stored as positive or negative, e.g. -600 reaches
                            // a threshold of 500.
                            if (Math.Abs(value) >= Math.Abs(checkedValue) && (valueCustomColoringLevel == null || Math.Abs(valueCustomColoringLevel.Value) < Math.Abs(item.Level.Value)))
                            {
                                valueCustomColoringLevel = item.Level;
                            }    
                        }
                    }
                }
            }

            return valueCustomColoringLevel;
        }
    }
}
