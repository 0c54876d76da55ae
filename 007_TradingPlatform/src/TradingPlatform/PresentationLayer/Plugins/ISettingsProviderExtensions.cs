namespace TradingPlatform.PresentationLayer.Plugins;

using TradingPlatform.BusinessLayer;

/// <summary>
/// Provides utility extension methods for the <see cref="ISettingsProvider"/> interface.
/// </summary>
public static class ISettingsProviderExtensions
{
    /// <summary>
    /// Get default symbol
    /// </summary>
    /// <param name="settingsProvider">Setting provider</param>
    /// <returns>Object <see cref="Symbol"/> if default symbol enable or else <c>null</c></returns>
    public static Symbol GetDefaultSymbol(this ISettingsProvider settingsProvider)
    {
        // The cast throws if the setting value is null or not a bool. The as cast yields null when
        // the stored symbol has another type.
        return !(bool)settingsProvider.GetSettingValue("IsDefaultSymbolEnable") 
            ? null 
            : settingsProvider.GetSettingValue("Symbol") as Symbol;
    }
    /// <summary>
    /// Get default account
    /// </summary>
    /// <returns>Object <see cref="Account"/> if default account enable or else <c>null</c></returns>
    public static Account GetDefaultAccount(this ISettingsProvider settingsProvider)
    {
        return !(bool)settingsProvider.GetSettingValue("IsDefaultAccountEnable") 
            ? null 
            : settingsProvider.GetSettingValue("Account") as Account;
    }

    /// <summary>
    /// Get default account
    /// </summary>
    /// <param name="settingsProvider">Setting provider</param>
    /// <param name="symbol">Symbol with possible connection id</param>
    /// <returns>Object <see cref="Account"/> if exists or <c>null</c></returns>
    public static Account GetDefaultAccount(this ISettingsProvider settingsProvider, Symbol symbol)
    {
        var defaultAccount = settingsProvider.GetDefaultAccount();
        if (defaultAccount != null)
        {
            // The stored default is only used when there is no symbol to check it against, or when
            // it is on the symbol's connection.
            if (symbol == null || symbol.ConnectionId == defaultAccount.ConnectionId)
            {
                // The account is resolved again through the core from its create info, so the live
                // instance is returned, or null when none exists.
                return Core.Instance.GetAccount(defaultAccount.CreateInfo());
            }
        }

        // Otherwise the choice falls to the symbol, with the last selected account as a hint. A
        // null symbol gives null.
        return symbol?.GetDefaultAccount(Application.Instance.LastSelectedAccount);
    }
}
