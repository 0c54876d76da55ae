// The hidden string table Namespaces that the time-and-sales logger (src/_/Logger.cs) reads is not in the repository.
// Decoding none: each entry is a marker made from its own name.
namespace 냡
{
    internal static class Namespaces
    {
        internal static readonly string 원_Ḟḟ = "{원_Ḟḟ}";
        internal static readonly string 원_Ḧḧ = "{원_Ḧḧ}";
        internal static readonly string 원_Ṗṗ = "{원_Ṗṗ}";
        internal static readonly string 원_Ẅẅ = "{원_Ẅẅ}";
        internal static readonly string 원_Ẇẇ = "{원_Ẇẇ}";
        internal static readonly string 원_Ẫẫ = "{원_Ẫẫ}";
        internal static readonly string 원_Ẳẳ = "{원_Ẳẳ}";
        internal static readonly string 원_Ẹẹ = "{원_Ẹẹ}";
    }
}
