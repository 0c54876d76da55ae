// Chart centre: stand-in for the hidden string holder LangGen the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class LangGen
{
    public static class qf
    {
        public static string 낗냊(params object[] args) => "{LangGen.qf.낗냊}";
        public static string 낗냌(params object[] args) => "{LangGen.qf.낗냌}";
        public static string 낟낒(params object[] args) => "{LangGen.qf.낟낒}";
        public static string 낟낭(params object[] args) => "{LangGen.qf.낟낭}";
        public static string 낟낿(params object[] args) => "{LangGen.qf.낟낿}";
        public static string 낟넌(params object[] args) => "{LangGen.qf.낟넌}";
        public static string 날냻(params object[] args) => "{LangGen.qf.날냻}";
        public static string 낡(params object[] args) => "{LangGen.qf.낡}";
        public static string 낭냔(params object[] args) => "{LangGen.qf.낭냔}";
        public static string 낽(params object[] args) => "{LangGen.qf.낽}";
        public static string 냋낮(params object[] args) => "{LangGen.qf.냋낮}";
        public static string 냝(params object[] args) => "{LangGen.qf.냝}";
        public static string 냣냗(params object[] args) => "{LangGen.qf.냣냗}";
        public static string 냬(params object[] args) => "{LangGen.qf.냬}";
        public static string 냯(params object[] args) => "{LangGen.qf.냯}";
        public static string 냼나(params object[] args) => "{LangGen.qf.냼나}";
        public static string 넌낺(params object[] args) => "{LangGen.qf.넌낺}";
    }
}
