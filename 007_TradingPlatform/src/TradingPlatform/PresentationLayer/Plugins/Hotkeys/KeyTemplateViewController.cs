/*
 * Writes the display text for one NativeKey into its element, starting from the enum member's
 * name. Color keys and bar keys have a substring of that name replaced. Tick, the time-unit keys
 * and Line are given fixed texts instead, and every other key shows its enum name unchanged.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using 넎;

    internal class KeyTemplateViewController : TemplateViewController
    {
        private readonly NativeKey nativeKey;

        public KeyTemplateViewController(IHtmlBindable bindedObject, NativeKey nativeKey, string elementName = "hotkey_key", string cssClass = null)
            : base(bindedObject, elementName, cssClass)
        {
            this.nativeKey = nativeKey;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            BindedObject.UpdateHtml(ElementId, HtmlAction.SetInnerHtml, GetKeyText(nativeKey));
        }

        private string GetKeyText(NativeKey key)
        {
            // The text starts as the enum member's name from ToString. The name is only changed
            // when a case below applies.
            string unhexedKey = key.ToString();

            // The switch tests the nativeKey field rather than the key parameter. OnPopulate is
            // the only caller shown and passes that same field, so the two always agree here.
            switch (nativeKey)
            {
                case NativeKey.Black:
                case NativeKey.Blue:
                case NativeKey.Brown:
                case NativeKey.Green:
                case NativeKey.Magenta:
                case NativeKey.Orange:
                case NativeKey.Pink:
                case NativeKey.Red:
                case NativeKey.White:
                case NativeKey.Yellow:
                    // Replace changes every occurrence of the searched text. If the name does not
                    // contain it, the name is returned unchanged.
                    unhexedKey = unhexedKey.Replace(g.qf.냭낢(), g.qf.냐());
                    break;

                case NativeKey.Bar0:
                case NativeKey.Bar1:
                case NativeKey.Bar2:
                case NativeKey.Bar3:
                case NativeKey.Bar4:
                case NativeKey.Bar5:
                case NativeKey.Bar6:
                case NativeKey.Bar7:
                case NativeKey.Bar8:
                case NativeKey.Bar9:
                    // Bar0 to Bar9 share one replacement, so the digit at the end of each name
                    // stays in the result.
                    unhexedKey = unhexedKey.Replace(g.qf.냀넅(), g.qf.냀냑());
                    break;

                case NativeKey.Tick:
                    // For this key and the ones below, the enum name is discarded and a fixed text
                    // is used instead.
                    unhexedKey = g.qf.넌냷();
                    break;
                case NativeKey.DayUnit:
                    unhexedKey = g.qf.냀나();
                    break;
                case NativeKey.SecondUnit:
                    unhexedKey = g.qf.냀넍();
                    break;
                case NativeKey.MinuteUnit:
                    unhexedKey = g.qf.낤넉();
                    break;
                case NativeKey.HourUnit:
                    unhexedKey = g.qf.내();
                    break;
                case NativeKey.WeekUnit:
                    unhexedKey = g.qf.낹();
                    break;
                case NativeKey.Line:
                    unhexedKey = g.qf.난낿();
                    break;

                // Keys not listed fall through with their plain enum name as the displayed text.
                default:
                    break;
            }

            return unhexedKey;
        }
    }
}
