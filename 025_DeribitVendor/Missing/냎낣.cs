// The constants class of the signed client DeribitApiClient. Its values are not in the repository and are not guessed: each
// constant is a marker made from its own name.
namespace 냎
{
    internal static class 냎낣
    {
        internal const string 냎낒낒 = "{냎낣.냎낒낒}";
        internal const string 냎낒낗 = "{냎낣.냎낒낗}";
        internal const string 냎낒낙 = "{냎낣.냎낒낙}";
        internal const string 냎낒난 = "{냎낣.냎낒난}";
        internal const string 냎낒낟 = "{냎낣.냎낒낟}";
        internal const string 냎낒낣 = "{냎낣.냎낒낣}";
        internal const string 냎낒낤 = "{냎낣.냎낒낤}";
        internal const string 냎낒납 = "{냎낣.냎낒납}";
        internal const string 냎낒낭 = "{냎낣.냎낒낭}";
        internal const string 냎낒낰 = "{냎낣.냎낒낰}";
        internal const string 냎낒낷 = "{냎낣.냎낒낷}";
        internal const string 냎낒낿 = "{냎낣.냎낒낿}";
        internal const string 냎낒냀 = "{냎낣.냎낒냀}";
        internal const string 냎낒냂 = "{냎낣.냎낒냂}";
        internal const string 냎낒냄 = "{냎낣.냎낒냄}";
        internal const string 냎낒냆 = "{냎낣.냎낒냆}";
        internal const string 냎낒냋 = "{냎낣.냎낒냋}";
        internal const string 냎낒냎 = "{냎낣.냎낒냎}";
        internal const string 냎낒냕 = "{냎낣.냎낒냕}";
        internal const string 냎낒냖 = "{냎낣.냎낒냖}";
        internal const string 냎낒냞 = "{냎낣.냎낒냞}";
        internal const string 냎낒냡 = "{냎낣.냎낒냡}";
        internal const string 냎낒냣 = "{냎낣.냎낒냣}";
        internal const string 냎낒냤 = "{냎낣.냎낒냤}";
        internal const string 냎낒냬 = "{냎낣.냎낒냬}";
        internal const string 냎낒냭 = "{냎낣.냎낒냭}";
        internal const string 냎낒냮 = "{냎낣.냎낒냮}";
        internal const string 냎낒냯 = "{냎낣.냎낒냯}";
        internal const string 냎낒냴 = "{냎낣.냎낒냴}";
        internal const string 냎낒냶 = "{냎낣.냎낒냶}";
        internal const string 냎낒넄 = "{냎낣.냎낒넄}";
        internal const string 냎낒너 = "{냎낣.냎낒너}";
        internal const string 냎낒넌 = "{냎낣.냎낒넌}";
        internal const string 냎낒넎 = "{냎낣.냎낒넎}";
        internal const string 냎낝 = "{냎낣.냎낝}";
        internal const string 냎낞 = "{냎낣.냎낞}";
        internal const string 냎낡 = "{냎낣.냎낡}";
        internal const string 냎낥 = "{냎낣.냎낥}";
        internal const string 냎났 = "{냎낣.냎났}";
        internal const string 냎낮 = "{냎낣.냎낮}";
        internal const string 냎낲 = "{냎낣.냎낲}";
        internal const string 냎낹 = "{냎낣.냎낹}";
        internal const string 냎낼 = "{냎낣.냎낼}";
        internal const string 냎냋 = "{냎낣.냎냋}";
        internal const string 냎냜 = "{냎낣.냎냜}";
        internal const string 냎냟 = "{냎낣.냎냟}";
        internal const string 냎냥 = "{냎낣.냎냥}";
        internal const string 냎냪 = "{냎낣.냎냪}";
        internal const string 냎냴 = "{냎낣.냎냴}";
        internal const string 냎냹 = "{냎낣.냎냹}";
        internal const string 냎냻 = "{냎낣.냎냻}";
        internal const string 냎냽 = "{냎낣.냎냽}";
        internal const string 냎넁 = "{냎낣.냎넁}";
        internal const string 냎넉 = "{냎낣.냎넉}";
        internal const string 냎넑 = "{냎낣.냎넑}";
    }
}
