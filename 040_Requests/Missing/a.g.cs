namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table (host, process name, protocol version, product id, command texts).
    /// The table is not in the repository and is not decoded: each accessor returns a marker made from its own name (the
    /// code points of its name, so the marker stays the same through the ASCII channels the part writes and reads).
    /// </summary>
    internal static class g
    {
        internal static string 낒() => "{g:B092}";

        internal static string 낒낒() => "{g:B092-B092}";

        internal static string 낒낓() => "{g:B092-B093}";

        internal static string 낒낔() => "{g:B092-B094}";

        internal static string 낒낕() => "{g:B092-B095}";

        internal static string 낒낖() => "{g:B092-B096}";

        internal static string 낒낚() => "{g:B092-B09A}";

        internal static string 낒낛() => "{g:B092-B09B}";

        internal static string 낒낝() => "{g:B092-B09D}";

        internal static string 낒날() => "{g:B092-B0A0}";

        internal static string 낒낡() => "{g:B092-B0A1}";

        internal static string 낒낢() => "{g:B092-B0A2}";

        internal static string 낒낣() => "{g:B092-B0A3}";

        internal static string 낒낤() => "{g:B092-B0A4}";

        internal static string 낒낥() => "{g:B092-B0A5}";

        internal static string 낒낦() => "{g:B092-B0A6}";

        internal static string 낒남() => "{g:B092-B0A8}";

        internal static string 낒납() => "{g:B092-B0A9}";

        internal static string 낒낪() => "{g:B092-B0AA}";

        internal static string 낒낫() => "{g:B092-B0AB}";

        internal static string 낒났() => "{g:B092-B0AC}";

        internal static string 낒낭() => "{g:B092-B0AD}";

        internal static string 낒낯() => "{g:B092-B0AF}";

        internal static string 낒낰() => "{g:B092-B0B0}";

        internal static string 낒낱() => "{g:B092-B0B1}";

        internal static string 낒낲() => "{g:B092-B0B2}";

        internal static string 낒낳() => "{g:B092-B0B3}";

        internal static string 낒내() => "{g:B092-B0B4}";

        internal static string 낒낵() => "{g:B092-B0B5}";

        internal static string 낒낶() => "{g:B092-B0B6}";

        internal static string 낒낷() => "{g:B092-B0B7}";

        internal static string 낒낸() => "{g:B092-B0B8}";

        internal static string 낒낹() => "{g:B092-B0B9}";

        internal static string 낒낺() => "{g:B092-B0BA}";

        internal static string 낒낻() => "{g:B092-B0BB}";

        internal static string 낒낼() => "{g:B092-B0BC}";

        internal static string 낒낽() => "{g:B092-B0BD}";

        internal static string 낒낾() => "{g:B092-B0BE}";

        internal static string 낒낿() => "{g:B092-B0BF}";

        internal static string 낒냁() => "{g:B092-B0C1}";

        internal static string 낒냂() => "{g:B092-B0C2}";

        internal static string 낒냃() => "{g:B092-B0C3}";

        internal static string 낒냇() => "{g:B092-B0C7}";

        internal static string 낒냈() => "{g:B092-B0C8}";

        internal static string 낒냉() => "{g:B092-B0C9}";

        internal static string 낒냊() => "{g:B092-B0CA}";

        internal static string 낒냌() => "{g:B092-B0CC}";

        internal static string 낒냍() => "{g:B092-B0CD}";

        internal static string 낒냎() => "{g:B092-B0CE}";

        internal static string 낒냐() => "{g:B092-B0D0}";

        internal static string 낒냒() => "{g:B092-B0D2}";

        internal static string 낒냓() => "{g:B092-B0D3}";

        internal static string 낒냔() => "{g:B092-B0D4}";

        internal static string 낒냗() => "{g:B092-B0D7}";

        internal static string 낒냚() => "{g:B092-B0DA}";

        internal static string 낒냛() => "{g:B092-B0DB}";

        internal static string 낒냜() => "{g:B092-B0DC}";

        internal static string 낒냝() => "{g:B092-B0DD}";

        internal static string 낒냟() => "{g:B092-B0DF}";

        internal static string 낒냠() => "{g:B092-B0E0}";

        internal static string 낒냥() => "{g:B092-B0E5}";

        internal static string 낒냦() => "{g:B092-B0E6}";

        internal static string 낒냧() => "{g:B092-B0E7}";

        internal static string 낒냨() => "{g:B092-B0E8}";

        internal static string 낒냩() => "{g:B092-B0E9}";

        internal static string 낒냪() => "{g:B092-B0EA}";

        internal static string 낒냫() => "{g:B092-B0EB}";

        internal static string 낒냬() => "{g:B092-B0EC}";

        internal static string 낒냭() => "{g:B092-B0ED}";

        internal static string 낒냯() => "{g:B092-B0EF}";

        internal static string 낒냰() => "{g:B092-B0F0}";

        internal static string 낒냱() => "{g:B092-B0F1}";

        internal static string 낒냳() => "{g:B092-B0F3}";

        internal static string 낒냵() => "{g:B092-B0F5}";

        internal static string 낒냶() => "{g:B092-B0F6}";

        internal static string 낒냷() => "{g:B092-B0F7}";

        internal static string 낒냸() => "{g:B092-B0F8}";

        internal static string 낒냹() => "{g:B092-B0F9}";

        internal static string 낒냺() => "{g:B092-B0FA}";

        internal static string 낒냻() => "{g:B092-B0FB}";

        internal static string 낒냽() => "{g:B092-B0FD}";

        internal static string 낒냾() => "{g:B092-B0FE}";

        internal static string 낒냿() => "{g:B092-B0FF}";

        internal static string 낒넀() => "{g:B092-B100}";

        internal static string 낒넁() => "{g:B092-B101}";

        internal static string 낒넃() => "{g:B092-B103}";

        internal static string 낒넆() => "{g:B092-B106}";

        internal static string 낒넇() => "{g:B092-B107}";

        internal static string 낒너() => "{g:B092-B108}";

        internal static string 낒넉() => "{g:B092-B109}";

        internal static string 낒넊() => "{g:B092-B10A}";

        internal static string 낒넋() => "{g:B092-B10B}";

        internal static string 낒넌() => "{g:B092-B10C}";

        internal static string 낒넏() => "{g:B092-B10F}";

        internal static string 낒넑() => "{g:B092-B111}";

        internal static string 낞() => "{g:B09E}";

        internal static string 낣() => "{g:B0A3}";

        internal static string 낭() => "{g:B0AD}";

        internal static string 낭낗() => "{g:B0AD-B097}";

        internal static string 낭낙() => "{g:B0AD-B099}";

        internal static string 낭낣() => "{g:B0AD-B0A3}";

        internal static string 낭낦() => "{g:B0AD-B0A6}";

        internal static string 낭낰() => "{g:B0AD-B0B0}";

        internal static string 낭낵() => "{g:B0AD-B0B5}";

        internal static string 낭낸() => "{g:B0AD-B0B8}";

        internal static string 낭낽() => "{g:B0AD-B0BD}";

        internal static string 낭냇() => "{g:B0AD-B0C7}";

        internal static string 낭냎() => "{g:B0AD-B0CE}";

        internal static string 낭냖() => "{g:B0AD-B0D6}";

        internal static string 낭냚() => "{g:B0AD-B0DA}";

        internal static string 낭냟() => "{g:B0AD-B0DF}";

        internal static string 낭냧() => "{g:B0AD-B0E7}";

        internal static string 낭냪() => "{g:B0AD-B0EA}";

        internal static string 낭냯() => "{g:B0AD-B0EF}";

        internal static string 낭냵() => "{g:B0AD-B0F5}";

        internal static string 낭넁() => "{g:B0AD-B101}";

        internal static string 낭넏() => "{g:B0AD-B10F}";

        internal static string 낭넑() => "{g:B0AD-B111}";

        internal static string 낮() => "{g:B0AE}";

        internal static string 낰() => "{g:B0B0}";

        internal static string 낿() => "{g:B0BF}";

        internal static string 냀() => "{g:B0C0}";

        internal static string 냅() => "{g:B0C5}";

        internal static string 냎() => "{g:B0CE}";

        internal static string 냑() => "{g:B0D1}";

        internal static string 냯() => "{g:B0EF}";

        internal static string 냶() => "{g:B0F6}";

        internal static string 냷() => "{g:B0F7}";

        internal static string 넌() => "{g:B10C}";

        internal static string 넍() => "{g:B10D}";

    }
}
