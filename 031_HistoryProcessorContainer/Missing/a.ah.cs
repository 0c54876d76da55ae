// Hidden-string accessor the part calls and nothing holds: each member returns a marker made from its own name (no text is decoded).
namespace a;

internal static class ah
{
    internal static string 낒() => "{낒}";
    internal static string 낔() => "{낔}";
    internal static string 낗() => "{낗}";
    internal static string 낙() => "{낙}";
    internal static string 낚() => "{낚}";
    internal static string 난() => "{난}";
    internal static string 낣() => "{낣}";
    internal static string 낤() => "{낤}";
    internal static string 남() => "{남}";
    internal static string 납() => "{납}";
    internal static string 낭() => "{낭}";
    internal static string 낰() => "{낰}";
    internal static string 낷() => "{낷}";
    internal static string 낸() => "{낸}";
    internal static string 낺() => "{낺}";
    internal static string 낿() => "{낿}";
    internal static string 냁() => "{냁}";
    internal static string 냂() => "{냂}";
    internal static string 냎() => "{냎}";
    internal static string 냔() => "{냔}";
    internal static string 냜() => "{냜}";
    internal static string 냠() => "{냠}";
    internal static string 냡() => "{냡}";
    internal static string 냣() => "{냣}";
    internal static string 냤() => "{냤}";
    internal static string 냧() => "{냧}";
    internal static string 냪() => "{냪}";
    internal static string 냬() => "{냬}";
    internal static string 냯() => "{냯}";
    internal static string 냱() => "{냱}";
    internal static string 냶() => "{냶}";
    internal static string 냸() => "{냸}";
    internal static string 냻() => "{냻}";
    internal static string 냼() => "{냼}";
    internal static string 넃() => "{넃}";
    internal static string 넌() => "{넌}";
    internal static string 넎() => "{넎}";
}
