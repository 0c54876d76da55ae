using fxcore2;

namespace FXCMVendor.Tests;

/// <summary>
/// What FXCMVendor.Connect does after its guard and licence rule that lives outside the guarded class: a ForexConnect
/// session logs in (to the stand-in's in-process server) and the vendor's settings (냎.SessionSettings, the part's
/// SessionProperties) are read from the login's system properties.
/// </summary>
public sealed class SessionSettingsTests
{
    [Fact]
    public void LoggedInSession_VendorSettingsComeFromTheLoginsSystemProperties()
    {
        // Connect's settings from the login: text as sent, numbers parsed, a non-numeric or missing one the default.
        O2GTransport.Server = new ForexConnectServer { Users = { ["demo"] = "secret" }, SystemProperties = { ["ASSET_ID"] = "USD", ["TICKS_COUNT_1"] = "500", ["ASSET_DIGITS"] = "two" } };
        using var session = O2GTransport.createSession();
        session.login("demo", "secret", "http://127.0.0.1/", "Demo");

        var settings = 냎.SessionSettings.Create(session);
        Assert.Equal("USD", settings.GetProperty("ASSET_ID", string.Empty));
        Assert.Equal((500, 0, 300), (settings.GetProperty("TICKS_COUNT_1", 300), settings.GetProperty("ASSET_DIGITS", 0), settings.GetProperty("DOWNLOADING_STEP_DAY", 300)));
    }
}
