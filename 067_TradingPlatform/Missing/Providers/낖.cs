// The part's hidden constant table (absent from the repository): the topic kinds and field names RtdDataProvider.Create
// matches, its error texts and the connection name it refuses. Their texts are not known here: each constant is a
// marker made from its own name, so an RTD formula names a kind or field by that marker. The six values it hands
// GreekDataTopic are GreekType's members in their order, as the six fields stand in the factory.
using TradingPlatform.RTD.Server;

namespace RtdProviders;

internal static class 낖
{
    public const string 낒 = "{낒}";
    public const string 낗 = "{낗}";
    public const string 낙 = "{낙}";
    public const string 낚 = "{낚}";
    public const string 난 = "{난}";
    public const string 낟 = "{낟}";
    public const string 날 = "{날}";
    public const string 낣 = "{낣}";
    public const string 낤 = "{낤}";
    public const string 낦 = "{낦}";
    public const string 남 = "{남}";
    public const string 납 = "{납}";
    public const string 낭 = "{낭}";
    public const string 낰 = "{낰}";
    public const string 낷 = "{낷}";
    public const string 낸 = "{낸}";
    public const string 낺 = "{낺}";
    public const string 낽 = "{낽}";
    public const string 냀 = "{냀}";
    public const string 냂 = "{냂}";
    public const string 냄 = "{냄}";
    public const string 냆 = "{냆}";
    public const string 냇 = "{냇}";
    public const string 냋 = "{냋}";
    public const string 냎 = "{냎}";
    public const string 냕 = "{냕}";
    public const string 냖 = "{냖}";
    public const string 냘 = "{냘}";
    public const string 냚 = "{냚}";
    public const string 냞 = "{냞}";
    public const string 냡 = "{냡}";
    public const string 냣 = "{냣}";
    public const string 냤 = "{냤}";
    public const string 냬 = "{냬}";
    public const string 냭 = "{냭}";
    public const string 냮 = "{냮}";
    public const string 냯 = "{냯}";
    public const string 냴 = "{냴}";
    public const string 냵 = "{냵}";
    public const string 냶 = "{냶}";
    public const string 냸 = "{냸}";
    public const string 냼 = "{냼}";
    public const string 넁 = "{넁}";
    public const string 넄 = "{넄}";
    public const string 너 = "{너}";
    public const string 넌 = "{넌}";
    public const string 넎 = "{넎}";
    public const GreekType 냼냯 = GreekType.IV;
    public const GreekType 냼냬 = GreekType.Delta;
    public const GreekType 냼납 = GreekType.Gamma;
    public const GreekType 냼낷 = GreekType.Theta;
    public const GreekType 냼냂 = GreekType.Vega;
    public const GreekType 냼낤 = GreekType.Rho;
}
