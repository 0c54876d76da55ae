// Stand-ins for the simulation controls' hidden string holders (their texts are absent from the repository): each
// member is a marker made from its own name or index, never a guessed text. Setting keys built from them are markers
// too, consistent between the writer and the reader.
namespace smart.SimulationEnvironmentMessages
{
    internal static class lang
    {
        public static readonly Indexed 납 = new("납");

        internal sealed class Indexed
        {
            private readonly string name;
            public Indexed(string name) => this.name = name;
            public string this[int index] => "{" + this.name + "[" + index + "]}";
        }
    }
}

namespace SharedResources
{
    internal static class Local
    {
        public const string AggregateTrades = "{Local.AggregateTrades}";
        public const string AggregateTradesTime = "{Local.AggregateTradesTime}";
        public const string CloseOpen = "{Local.CloseOpen}";
        public const string CustomSettings = "{Local.CustomSettings}";
        public const string Disabled = "{Local.Disabled}";
        public const string DownUp = "{Local.DownUp}";
        public const string EmulationActive = "{Local.EmulationActive}";
        public const string EnableGeneration = "{Local.EnableGeneration}";
        public const string EveryPrice = "{Local.EveryPrice}";
        public const string EveryPriceInsideBarDirection = "{Local.EveryPriceInsideBarDirection}";
        public const string InsideCandleFill = "{Local.InsideCandleFill}";
        public const string OneMinute = "{Local.OneMinute}";
        public const string OpenClose = "{Local.OpenClose}";
        public const string Period = "{Local.Period}";
        public const string Random = "{Local.Random}";
        public const string TickSizeStep = "{Local.TickSizeStep}";
        public const string Type = "{Local.Type}";
        public const string UpDown = "{Local.UpDown}";
        public const string UsingGeneralSettings = "{Local.UsingGeneralSettings}";
        public const string enableTickGenerationQuoteGenerationControl = "{Local.enableTickGenerationQuoteGenerationControl}";
        public const string quotesGenerationMode = "{Local.quotesGenerationMode}";
    }
}

namespace SimulationEnvironmentControls.Models
{
    internal static class Strings
    {
        public const string CMEClearing = "{Strings.CMEClearing}";
        public const string COMEXClearing = "{Strings.COMEXClearing}";
        public const string Clearing = "{Strings.Clearing}";
        public const string ClearingParametersCaption = "{Strings.ClearingParametersCaption}";
        public const string ClearingType = "{Strings.ClearingType}";
        public const string DOM = "{Strings.DOM}";
        public const string DOM2 = "{Strings.DOM2}";
        public const string DeliveryDays = "{Strings.DeliveryDays}";
        public const string DeliveryDaysCaption = "{Strings.DeliveryDaysCaption}";
        public const string DomQuoteGenerationParameters = "{Strings.DomQuoteGenerationParameters}";
        public const string Fee = "{Strings.Fee}";
        public const string FeeValue = "{Strings.FeeValue}";
        public const string Fees100kQuote = "{Strings.Fees100kQuote}";
        public const string GenerateAdditionalQuotesForClearing = "{Strings.GenerateAdditionalQuotesForClearing}";
        public const string GenerateAdditionalQuotesForClearingCaption = "{Strings.GenerateAdditionalQuotesForClearingCaption}";
        public const string Last = "{Strings.Last}";
        public const string LastQuoteGenerationParameters = "{Strings.LastQuoteGenerationParameters}";
        public const string LocalizationScope = "{Strings.LocalizationScope}";
        public const string Mark = "{Strings.Mark}";
        public const string MarkQuoteGenerationParameters = "{Strings.MarkQuoteGenerationParameters}";
        public const string Measurement = "{Strings.Measurement}";
        public const string NYMEXClearing = "{Strings.NYMEXClearing}";
        public const string None = "{Strings.None}";
        public const string PerContract = "{Strings.PerContract}";
        public const string Points = "{Strings.Points}";
        public const string UnknownHistoryType = "{Strings.UnknownHistoryType}";
    }

    internal static class manual
    {
        public const string гпювнй = "{manual.гпювнй}";
        public const string еюлщт = "{manual.еюлщт}";
        public const string дюрю_кер_3_вслемшцн_цнд = "{manual.дюрю_кер_3_вслемшцн_цнд}";
        public const string сйюгюмн_ме_имне_онкнфемхе_яннрберресчыхл_яеяяхх = "{manual.сйюгюмн_ме_имне_онкнфемхе_яннрберресчыхл_яеяяхх}";
        public const string тшанп_ячлбнкю = "{manual.тшанп_ячлбнкю}";
        public const string тюрю_кер_бяецн_2_яейс = "{manual.тюрю_кер_бяецн_2_яейс}";
        public const string тюрю_цемепюжхх_йнрнпюъ_днкфмю_анкэье_2_яейс = "{manual.тюрю_цемепюжхх_йнрнпюъ_днкфмю_анкэье_2_яейс}";

        internal static class евлащод
        {
            public const string вщкюиы = "{manual.евлащод.вщкюиы}";
            public const string дюммше = "{manual.евлащод.дюммше}";
            public const string йнм = "{manual.евлащод.йнм}";
            public const string йнмюб = "{manual.евлащод.йнмюб}";
            public const string кньйнцн = "{manual.евлащод.кньйнцн}";
            public const string люаняюкэохши = "{manual.евлащод.люаняюкэохши}";
            public const string роюпр = "{manual.евлащод.роюпр}";
            public const string шавюкэ = "{manual.евлащод.шавюкэ}";
        }

        internal static class тпясэ
        {
            public const string вллтягыш = "{manual.тпясэ.вллтягыш}";
        }
    }
}

namespace SimulationEnvironmentControls.Models
{
    /// <summary>The rows' hidden string table as the rows name it (their alias `g` of lang, which the assembly's global
    /// namespace `g` hides): the same markers.</summary>
    internal static class g
    {
        public static readonly smart.SimulationEnvironmentMessages.lang.Indexed 납 = smart.SimulationEnvironmentMessages.lang.납;
    }
}
