using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Settings.OTP;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>Opens the platform's browser windows (set by the host at start).</summary>
    public IBrowserFactory BrowserFactory { get; set; }

    /// <summary>Creates the sign-in browser of OAuth connections (set by the host at start).</summary>
    public IOAuthBrowserCreator OAuthBrowserCreator { get; set; }

    /// <summary>A connection asks the user for a one-time password: the holder to fill, the login, the message.</summary>
    public event Action<OTPHolder, string, string> OnRequestOTP;

    /// <summary>A connection to a real account starts while a simulator runs: the host asks the user (old, new connection name) whether to go on.</summary>
    public event Func<string, string, bool> OnAskUserConfirmationForTradingWithRunningEmulator;

    /// <summary>Shows the user a prepared notice (kept in the application's log as the other notices are).</summary>
    public void PushDealTicket(DealTicket dealTicket)
    {
        if (dealTicket == null)
            return;
        this.Loggers.Log($"{dealTicket.Header}: {dealTicket.Description}", IsErrorDealTicket(dealTicket.Type) ? LoggingLevel.Error : LoggingLevel.Info);
        this.DealTicketReceived?.Invoke(dealTicket);
    }

    /// <summary>The program's branding: the branding part found in the program's folder, else the program's own names
    /// (set by <see cref="InitializeBrandingInformation"/>).</summary>
    public IBrandingInformation BrandingInformation { get; private set; }

    /// <summary>The version of the program (all its assemblies share one).</summary>
    public Version CurrentVersion => typeof(Core).Assembly.GetName().Version;

    /// <summary>The user's data folder of the program.</summary>
    public string ApplicationDataFolder => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TradingPlatform");

    /// <summary>Finds the branding among the parts of the program's folder (the first class that implements
    /// <see cref="IBrandingInformation"/> and can be created); without one the program's own names serve.</summary>
    public void InitializeBrandingInformation()
    {
        PartsLoader.LoadParts();
        foreach (var type in PartsLoader.FindTypes<IBrandingInformation>())
        {
            if (type == typeof(ProgramBrandingInformation) || type.GetConstructor(Type.EmptyTypes) == null)
                continue;
            try
            {
                this.BrandingInformation = (IBrandingInformation)Activator.CreateInstance(type);
                return;
            }
            catch (Exception ex)
            {
                this.Loggers.Log(ex, $"Branding {type.FullName} can't be created");
            }
        }

        this.BrandingInformation = new ProgramBrandingInformation();
    }

    /// <summary>The program's clock was changed: the offset to the servers' time is measured anew by the connections.</summary>
    public void ForceTimeSync()
    {
        this.TimeUtils.ServerTimeOffset = TimeSpan.Zero;
    }

    /// <summary>Ends the program's work: every connection is disconnected.</summary>
    public void Dispose()
    {
        foreach (var connection in this.Connections.All)
        {
            try
            {
                connection.Disconnect();
            }
            catch (Exception ex)
            {
                this.Loggers.Log(ex);
            }
        }
    }
}
