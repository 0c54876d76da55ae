namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>The resource strings the code reads from Resources; the resource file is absent, so each is a marker made from its name, in brackets (braces would make the format strings among them invalid).</summary>
    public static partial class Resources
    {
        public const string Class_PasswordViewControllerName = "[Resources.Class_PasswordViewControllerName]";
        public const string Id_HtmlPairColor_Color1 = "[Resources.Id_HtmlPairColor_Color1]";
        public const string Id_HtmlPairColor_Color1Enable = "[Resources.Id_HtmlPairColor_Color1Enable]";
        public const string Id_HtmlPairColor_Color2 = "[Resources.Id_HtmlPairColor_Color2]";
        public const string Id_HtmlPairColor_Color2Enable = "[Resources.Id_HtmlPairColor_Color2Enable]";
        public const string NameSuffix_Checkbox = "[Resources.NameSuffix_Checkbox]";
        public const string NameSuffix_Color1Title = "[Resources.NameSuffix_Color1Title]";
        public const string NameSuffix_Color2Title = "[Resources.NameSuffix_Color2Title]";
        public const string Template_DoubleNumeric = "[Resources.Template_DoubleNumeric]";
        public const string Template_IntegerNumeric = "[Resources.Template_IntegerNumeric]";
        public const string Template_LongNumeric = "[Resources.Template_LongNumeric]";
        public const string Template_NumberRange = "[Resources.Template_NumberRange]";
        public const string Template_PairColor = "[Resources.Template_PairColor]";
        public const string Template_Password = "[Resources.Template_Password]";
        public const string Template_PeriodViewController = "[Resources.Template_PeriodViewController]";
        public const string alertIdSuffix = "[Resources.alertIdSuffix]";
        public const string arrowIdSuffix = "[Resources.arrowIdSuffix]";
        public const string blurEvent = "[Resources.blurEvent]";
        public const string changeEvent = "[Resources.changeEvent]";
        public const string clickEvent = "[Resources.clickEvent]";
        public const string close = "[Resources.close]";
        public const string copyEvent = "[Resources.copyEvent]";
        public const string dimensionIdSuffix = "[Resources.dimensionIdSuffix]";
        public const string displayProperty = "[Resources.displayProperty]";
        public const string during_advanced_trading_operation = "[Resources.during_advanced_trading_operation]";
        public const string empty = "[Resources.empty]";
        public const string errorDisplayProperty = "[Resources.errorDisplayProperty]";
        public const string errorIdSuffix = "[Resources.errorIdSuffix]";
        // The escape that goes before each culture symbol put into a regex character class (the code says so where it
        // uses it); a marker here would make the class invalid.
        public const string escapedSymbol = "\\";
        public const string fullscreen = "[Resources.fullscreen]";
        public const string hide = "[Resources.hide]";
        public const string inputEvent = "[Resources.inputEvent]";
        public const string keyDownEvent = "[Resources.keyDownEvent]";
        public const string localizationContext = "[Resources.localizationContext]";
        public const string maximize_1x = "[Resources.maximize_1x]";
        public const string maximize_2x = "[Resources.maximize_2x]";
        public const string messageCannotParseString = "[Resources.messageCannotParseString]";
        public const string mouseDownEvent = "[Resources.mouseDownEvent]";
        public const string mouseUpEvent = "[Resources.mouseUpEvent]";
        public const string numberDecimalSeparator = "[Resources.numberDecimalSeparator]";
        public const string numberValuePrefix = "[Resources.numberValuePrefix]";
        public const string numberValueSuffix = "[Resources.numberValueSuffix]";
        public const string passwordEyeSuffix = "[Resources.passwordEyeSuffix]";
        public const string passwordIconSuffix = "[Resources.passwordIconSuffix]";
        public const string passwordInfoSuffix = "[Resources.passwordInfoSuffix]";
        public const string passwordSavePasswordSuffix = "[Resources.passwordSavePasswordSuffix]";
        public const string placeholderIdSuffix = "[Resources.placeholderIdSuffix]";
        public const string renewPassword = "[Resources.renewPassword]";
        public const string requiredField = "[Resources.requiredField]";
        public const string settings_3x = "[Resources.settings_3x]";
        public const string wrongIncrement = "[Resources.wrongIncrement]";
        public const string wrongIncrement2 = "[Resources.wrongIncrement2]";
        public const string wrongMaximum = "[Resources.wrongMaximum]";
        public const string wrongMinimum = "[Resources.wrongMinimum]";
    }
}
