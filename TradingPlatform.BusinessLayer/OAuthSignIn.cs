using Duende.IdentityModel.OidcClient;
using Duende.IdentityModel.OidcClient.Browser;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The sign-in of a connection's OAuth setting (<see cref="SettingItemOAuth"/>, e.g. 035's miriNex), run before the
/// vendor connects: an OIDC client of the setting's client options signs in through the host's browser
/// (<c>Core.Instance.OAuthBrowserCreator</c>) and its tokens go into the setting's <see cref="OAuthResult"/>. Saved
/// tokens are kept when the setting says to use them; a failed sign-in leaves the result without tokens (the vendor
/// answers that).
/// </summary>
internal static class OAuthSignIn
{
    public static void Run(IEnumerable<SettingItem> settings, CancellationToken token)
    {
        foreach (var setting in settings.ExpandGroups().OfType<SettingItemOAuth>().ToList())
        {
            if (setting.Options is not OidcClientOptions options || Core.Instance.OAuthBrowserCreator == null)
                continue;
            var result = setting.Value as OAuthResult ?? new OAuthResult();
            if (result.UseSavedTokens && !string.IsNullOrEmpty(result.AccessToken))
                continue;

            result.AccessToken = result.RefreshToken = null;
            setting.Value = result;

            options.Browser = new Browser();
            // the client asks the userinfo endpoint after the tokens when LoadProfile is on, and throws where the
            // provider names none (miriNex names authorize and token endpoints only)
            if (options.ProviderInformation != null && !options.ProviderInformation.SupportsUserInfo)
                options.LoadProfile = false;

            var login = new OidcClient(options).LoginAsync(cancellationToken: token).GetAwaiter().GetResult();
            if (login.IsError)
            {
                Core.Instance.Loggers.Log($"Sign-in of '{setting.Name}' failed", $"{login.Error} {login.ErrorDescription}", LoggingLevel.Error);
                continue;
            }

            result.AccessToken = login.AccessToken;
            result.RefreshToken = login.RefreshToken;
        }
    }

    /// <summary>The OIDC client's browser: the host's sign-in window, done when it reaches the redirect address.</summary>
    private sealed class Browser : IBrowser
    {
        public async Task<BrowserResult> InvokeAsync(BrowserOptions options, CancellationToken cancellationToken = default)
        {
            var control = Core.Instance.OAuthBrowserCreator.CreateBrowser(true);
            if (control == null)
                return new BrowserResult { ResultType = BrowserResultType.UnknownError, Error = "No browser" };

            var done = new TaskCompletionSource<BrowserResult>(TaskCreationOptions.RunContinuationsAsynchronously);
            void OnNavigated(string url)
            {
                if (url != null && url.StartsWith(options.EndUrl, StringComparison.OrdinalIgnoreCase))
                    done.TrySetResult(new BrowserResult { ResultType = BrowserResultType.Success, Response = url });
            }
            void OnClosed() => done.TrySetResult(new BrowserResult { ResultType = BrowserResultType.UserCancel });

            control.Navigated += OnNavigated;
            control.BrowserClosed += OnClosed;
            try
            {
                control.ShowBrowser(options.StartUrl, false);
                return await done.Task.WaitAsync(cancellationToken);
            }
            finally
            {
                control.Navigated -= OnNavigated;
                control.BrowserClosed -= OnClosed;
                control.CloseBrowser();
            }
        }
    }
}
