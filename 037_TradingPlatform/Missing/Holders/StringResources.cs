// Stand-in for the hidden string table StringResources: its texts are absent from the repository, so each member returns a marker
// made from its own name (nothing is decoded).
namespace App.Text
{
    internal static class StringResources
    {
        public static string 낭낿() => "{낭낿}";
        public static string 낭냪() => "{낭냪}";
        public static string 냎낦() => "{냎낦}";
        public static string 냡() => "{냡}";
        public static string 넌냙() => "{넌냙}";
    }
}
