// Chart centre: stand-in for the hidden string holder ResourceLoader the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class ResourceLoader
{
    public static string Get(params object[] args) => "{ResourceLoader.Get}";
}
