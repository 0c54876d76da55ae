/*
 * Holds a text note attached to a price, with an optional custom font and text/background colors,
 * and maps it to and from platform setting items. Setting a color rebuilds the matching brush, and
 * the brush setters dispose the brush they replace, so each comment owns at most one live text
 * brush and one live back brush. The Settings getter hides the price item and ties the font and
 * color items' visibility to the custom-style flag. The setter reads items back by the same name
 * keys.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace 너
{
   internal class ScalperComment : ICustomizable
   {
      private Brush textBrush;
      private Brush backBrush;
      private Color textColor;
      private Color backColor;

      public String Comment { get; set; }

      public Double Price { get; private set; }

      public Font Font { get; private set; }

      /// <summary>
      /// Assigning a new brush disposes the old one, so a caller must not keep using a brush it
      /// took from the getter after replacing it.
      /// </summary>
      public Brush TextBrush
      {
         get => textBrush; set
         {
            textBrush?.Dispose();
            textBrush = value;
         }
      }

      public Brush BackBrush
      {
         get => backBrush; set
         {
            backBrush?.Dispose();
            backBrush = value;
         }
      }

      /// <summary>
      /// Every assignment allocates a new SolidBrush and disposes the previous one, even when the
      /// color is unchanged.
      /// </summary>
      public Color TextColor
      {
         get => textColor; set
         {
            textColor = value;
            TextBrush = new SolidBrush(textColor);
         }
      }
      public Color BackColor
      {
         get => backColor; set
         {
            backColor = value;
            BackBrush = new SolidBrush(backColor);
         }
      }

      public Boolean UseCustomStyle { get; set; }

      /// <summary>
      /// Comment and Font stay null, and both brushes stay null until a color is assigned.
      /// </summary>
      public ScalperComment(Double price)
      {
         Price = price;
         UseCustomStyle = false;
      }

      /// <summary>
      /// Assigning the colors last creates both brushes through the color setters.
      /// </summary>
      public void 낿(Double price, Boolean useCustomStyle, String comment, Font font, Color foreColor, Color backgroundColor)
      {
         Price = price;
         UseCustomStyle = useCustomStyle;
         Comment = comment;
         Font = font;
         TextColor = foreColor;
         BackColor = backgroundColor;
      }

      /// <summary>
      /// Changes only the style and leaves the price, text and custom-style flag untouched.
      /// </summary>
      public void 낿(Color foreColor, Color backgroundColor, Font font)
      {
         TextColor = foreColor;
         BackColor = backgroundColor;
         Font = font;
      }

      public IList<SettingItem> Settings
      {
         get
         {
            IList<SettingItem> result = new List<SettingItem>();
            result.Add(new SettingItemDouble(g.qf.낒냸(), Price)
            {
               VisibilityMode = VisibilityMode.Invisible
            });
            result.Add(new SettingItemString(g.qf.낒낸(), Comment)
            {
               Text = g.qf.낒낸()
            });
            result.Add(new SettingItemBoolean(g.qf.낒낦(), UseCustomStyle)
            {
               Text = g.qf.낒낽(),
            });

            // The same relation object is shared by the font and color items, so both follow the
            // custom-style boolean item.
            SettingItemRelationVisibility relation = new SettingItemRelationVisibility(g.qf.낒낦(), true);
            result.Add(new SettingItemFont(g.qf.낒냵(), Font)
            {
               Text = g.qf.낒냵(),
               Relation = relation
            });
            result.Add(new SettingItemPairColor(g.qf.낒냚(), new PairColor(TextColor, BackColor, g.qf.냔(), g.qf.냦()))
            {
               Text = g.qf.낒냇(),
               Relation = relation
            });

            return result;
         }

         set
         {
            // Items are looked up by name, and a missing key leaves the current value in place. A
            // value of the wrong type makes the cast throw.
            var settings = (Dictionary<String, SettingItem>)new SettingsHolder(value);
            if (settings.TryGetValue(g.qf.낒냸(), out var setting))
               Price = (Double)setting.Value;
            if (settings.TryGetValue(g.qf.낒낦(), out setting))
               UseCustomStyle = (Boolean)setting.Value;
            if (settings.TryGetValue(g.qf.낒낸(), out setting))
               Comment = (String)setting.Value;
            if (settings.TryGetValue(g.qf.낒냵(), out setting))
               Font = (Font)setting.Value;
            // Color1 becomes the text color and Color2 the back color, and each goes through its
            // setter, so both brushes are recreated.
            if (settings.TryGetValue(g.qf.낒냚(), out setting))
            {
               var colors = (PairColor)setting.Value;
               TextColor = colors.Color1;
               BackColor = colors.Color2;
            }
         }
      }
   }
}
