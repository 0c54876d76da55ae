// Chart centre: stand-in for the hidden string holder FibonacciVaribales the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class FibonacciVaribales
{
    public const string FIB_1618 = "{FibonacciVaribales.FIB_1618}";
    public const string FIB_2618 = "{FibonacciVaribales.FIB_2618}";
    public const string FIB_3618 = "{FibonacciVaribales.FIB_3618}";
    public const string FIB_4618 = "{FibonacciVaribales.FIB_4618}";
    public const string FIB_67 = "{FibonacciVaribales.FIB_67}";
    public const string showExtensionLines = "{FibonacciVaribales.showExtensionLines}";
}
