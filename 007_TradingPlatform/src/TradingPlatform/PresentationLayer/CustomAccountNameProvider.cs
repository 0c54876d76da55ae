/*
 * Keeps a custom text name for each account and exposes the same map as a list of settings so it
 * can be saved and loaded. Each map entry becomes one unnamed group that holds an account item and
 * a name item, and the setter reads such groups back by item name. SetCustomName changes one entry
 * and raises ParametersChanged. The Settings setter merges entries without raising it.
 */
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;
using g;

namespace TradingPlatform.PresentationLayer;

public sealed class CustomAccountNameProvider : ICustomizable
{
    private Action ParametersChanged__BackingField;

    /// <summary>
    /// Keyed by account. Values stored through SetCustomName are never empty, but the Settings
    /// setter can store null.
    /// </summary>
    private readonly ConcurrentDictionary<Account, string> PRIVATE_ACCOUNT_ACCOUNTS;

    public IList<SettingItem> Settings
    {
        get
        {
            var list = new List<SettingItem>();
            // There is one group per entry, so the order of the result follows the dictionary's
            // enumeration, which is not guaranteed.
            foreach (var item in PRIVATE_ACCOUNT_ACCOUNTS)
            {
                var list2 = new List<SettingItem>
                {
                    new SettingItemAccount(qf.PRIVATE_ACCOUNT_ACCOUNT(), item.Key),
                    new SettingItemString(qf.PRIVATE_ACCOUNT_NAMES(), item.Value)
                };
                SettingItemGroup settingItemGroup = new SettingItemGroup(string.Empty, list2);
                list.Add(settingItemGroup);
            }
            return list;
        }
        set
        {
            foreach (SettingItem item in value)
            {
                // Items that are not groups are skipped.
                if (!(item is SettingItemGroup settingItemGroup))
                {
                    continue;
                }
                Account account = null;
                string value2 = null;
                // Items are matched by Name against the same keys the getter writes, and other
                // names are ignored. When a key repeats within a group, the last item wins.
                foreach (SettingItem item2 in settingItemGroup.Value as IList<SettingItem>)
                {
                    string name = item2.Name;
                    if (!(name == qf.PRIVATE_ACCOUNT_ACCOUNT()))
                    {
                        if (name == qf.PRIVATE_ACCOUNT_NAMES())
                        {
                            value2 = item2.Value as string;
                        }
                        continue;
                    }
                    account = item2.Value as Account;
                }
                // A group with no account item is dropped. Existing entries that are absent from
                // value are kept, so this merges rather than replaces.
                if (account != null)
                {
                    PRIVATE_ACCOUNT_ACCOUNTS[account] = value2;
                }
            }
        }
    }

    public event Action ParametersChanged
    {
        add
        {
            Action action = ParametersChanged__BackingField;
            Action action2;
            // This is a retry loop: it combines the handler with the list read earlier and
            // publishes the result only if no other thread swapped the list in between. Otherwise
            // it retries with the newer list.
            do
            {
                action2 = action;
                Action value2 = (Action)Delegate.Combine(action2, value);
                action = Interlocked.CompareExchange(ref ParametersChanged__BackingField, value2, action2);
            }
            while (action != action2);
        }
        remove
        {
            Action action = ParametersChanged__BackingField;
            Action action2;
            do
            {
                action2 = action;
                Action value2 = (Action)Delegate.Remove(action2, value);
                action = Interlocked.CompareExchange(ref ParametersChanged__BackingField, value2, action2);
            }
            while (action != action2);
        }
    }

    public CustomAccountNameProvider()
    {
        this.PRIVATE_ACCOUNT_ACCOUNTS = new ConcurrentDictionary<Account, string>();
    }

    public void SetCustomName(Account account, string customName)
    {
        // A null or empty name clears the entry. For example, SetCustomName(a, "") removes a's
        // name, and GetAccountCustomName(a) then returns null.
        if (string.IsNullOrEmpty(customName))
        {
            PRIVATE_ACCOUNT_ACCOUNTS.TryRemove(account, out _);
        }
        else
        {
            PRIVATE_ACCOUNT_ACCOUNTS[account] = customName;
        }
        // Listeners are raised on every call, even when the entry did not change.
        this.ParametersChanged__BackingField?.Invoke();
    }

    public string GetAccountCustomName(Account account)
    {
        // A null account gets null back instead of reaching the dictionary, which does not accept
        // null keys.
        if (account == null)
        {
            return null;
        }
        
        string value;
        if (PRIVATE_ACCOUNT_ACCOUNTS.TryGetValue(account, out value))
        {
            return value;
        }
        
        return null;
    }
}
