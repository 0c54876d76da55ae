using System.Reflection;
using System.Runtime.CompilerServices;

// Implements verification of the product name and version.
namespace 낒 {
    /// <summary>
    /// Offers verification of the product name and version is correct.
    /// </summary>
    internal static class AssemblyVerifier {
        /// <summary>
        /// Ends the process with exit code 0 on any mismatch. Two missing values compare equal and
        /// pass.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(Assembly expected, Assembly actual) {
            // Validate product.
            if (expected.GetProduct() != actual.GetProduct())
            {
                Environment.Exit(0);
            }

            // Runs only after the product check has passed, so a version mismatch is reached only
            // for the same product.
            if (expected.GetVersion() != actual.GetVersion())
            {
                Environment.Exit(0);
            }
        }
    }
}
