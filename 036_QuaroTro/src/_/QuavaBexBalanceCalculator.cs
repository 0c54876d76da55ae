/*
 * Supplies the margin calculator's inputs from the vendor integration: funds available for the
 * current account in the balance currency, and leverage for the current account and symbol, or
 * null when either is unset.
 */
namespace 냂
{
    using TradingPlatform.BusinessLayer;
    using QuaroTro.API;
    internal class QuavaBexBalanceCalculator : MarginBasedBalanceCalculator
    {
        private readonly IPlatformDependentVendorIntegration vendor;

        public QuavaBexBalanceCalculator(IPlatformDependentVendorIntegration owner) => vendor = owner;

        protected override double? GetAvailableForOrder() =>
            CurrentAccount is null ? null : vendor.GetBalance(CurrentAccount.Id, BalanceCurrency);

        protected override int? GetLeverage() => CurrentAccount is null || CurrentSymbol is null
            ? null
            : (int?)vendor.GetLeverage(CurrentAccount.Id, CurrentSymbol.Id);
    }
}
