/*
 * Masks part of an account name with asterisks for display. Three settings control it, and each
 * raises ParametersChanged when assigned. ProcessAccountName applies the current settings to one
 * string.
 */
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer;

public class PrivacySettings
{
    private bool _hideAccountName;
    private int _hideAccountNameSymbolsCount;
    private CountdownDirection _hideAccountNameDirection;
    private Action _parametersChanged;

    public bool HideAccountName
    {
        get => _hideAccountName;
        set
        {
            _hideAccountName = value;
            // Raised on every assignment, even when the value is unchanged.
            _parametersChanged?.Invoke();
        }
    }
    public int HideAccountNameSymbolsCount
    {
        get => _hideAccountNameSymbolsCount;
        set
        {
            _hideAccountNameSymbolsCount = value;
            _parametersChanged?.Invoke();
        }
    }
    public CountdownDirection HideAccountNameDirection
    {
        get => _hideAccountNameDirection;
        set
        {
            _hideAccountNameDirection = value;
            _parametersChanged?.Invoke();
        }
    }

    public event Action ParametersChanged
    {
        add => _parametersChanged += value;
        remove => _parametersChanged -= value;
    }

    public PrivacySettings()
    {
        // The defaults go through the properties, but no handler can be attached yet, so nothing
        // is raised.
        HideAccountName = false;
        HideAccountNameDirection = CountdownDirection.Right;
        HideAccountNameSymbolsCount = 2;
    }

    public string ProcessAccountName(string account)
    {
        if (!HideAccountName)
            return account;

        if (string.IsNullOrEmpty(account))
            return account;

        // When the count covers the whole name, every character is masked. For example, "ABC" with
        // count 5 gives "***".
        if (HideAccountNameSymbolsCount >= account.Length)
            return new string('*', account.Length);

        // Left masks the first characters, so "ABCDEF" with count 2 gives "**CDEF". Otherwise the
        // last characters are masked, giving "ABCD**".
        if (HideAccountNameDirection == CountdownDirection.Left)
        {
            return new string('*', HideAccountNameSymbolsCount) + account.Substring(HideAccountNameSymbolsCount, account.Length - HideAccountNameSymbolsCount);
        }
        return account.Substring(0, account.Length - HideAccountNameSymbolsCount) + new string('*', HideAccountNameSymbolsCount);
    }
}
