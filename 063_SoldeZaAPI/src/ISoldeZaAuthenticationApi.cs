using Refit;
using SoldeZa.API.Models.Authorization;

namespace SoldeZa.API
{
    /// <summary>
    /// Log in and out. A reply's token is what the caller stores in <see cref="SoldeZaClient.JwtToken"/>;
    /// methods marked "Authorization: Bearer" get it filled in by the client's handler.
    /// Signatures from the committed Refit output; routes are this build's own.
    /// </summary>
    public interface ISoldeZaAuthenticationApi
    {
        [Get("/auth/demo")]
        Task<SoldeZaAuthorizationResult> GetDemoTokenAsync(CancellationToken cancellation);

        [Post("/auth/login")]
        Task<SoldeZaAuthorizationResult> LoginAsync([Body] SoldeZaLoginRequest request, CancellationToken cancellation);

        /// <summary>Login confirmed with a second-factor code.</summary>
        [Post("/auth/login/device")]
        Task<SoldeZaAuthorizationResult> LoginDeviceAsync([Body] SoldeZaLoginRequest request, [Query] string code, CancellationToken cancellation);

        [Post("/auth/device")]
        [Headers("Authorization: Bearer")]
        Task<SoldeZaAuthorizationResult> ProvideDeviceInfo([Body] SoldeZaDeviceInfo deviceInfo, CancellationToken cancellation);

        [Post("/auth/logout")]
        [Headers("Authorization: Bearer")]
        Task LogoutAsync();
    }
}
