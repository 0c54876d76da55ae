/*
 * Carries an account to record as the last selected one, under the fixed SetLastSelectedAccount
 * command type.
 */
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSetLastSelectedAccount : ApplicationCommand
{
    [CompilerGenerated]
    private Account account;

    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SetLastSelectedAccount;
        }
    }

    /// <summary>
    /// Plain get/set with no checks, so the account is held by reference and may be null if never
    /// assigned.
    /// </summary>
    public Account Account
    {
        [CompilerGenerated]
        get
        {
            return account;
        }
        [CompilerGenerated]
        set
        {
            account = value;
        }
    }
}
