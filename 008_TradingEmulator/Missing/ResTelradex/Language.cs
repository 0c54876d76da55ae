// The account info texts of the emulator's resources (ResTelradex.Language) are not in the repository: each key is a
// marker made from its own name.
namespace ResTelradex
{
    internal static class Language
    {
        public const string AccountInfoGroup = "{Language.AccountInfoGroup}";
        public const string AccountInfoKeyBalanceTotal = "{Language.AccountInfoKeyBalanceTotal}";
        public const string AccountInfoKeyBalanceUnr = "{Language.AccountInfoKeyBalanceUnr}";
        public const string AccountInfoKeyPl = "{Language.AccountInfoKeyPl}";
        public const string AccountInfoKeyFee = "{Language.AccountInfoKeyFee}";
        public const string AccountInfoKeySwaps = "{Language.AccountInfoKeySwaps}";
    }
}
