/*
 * Builds futures REST URLs from the endpoint and fixed path pieces and passes them to the generic
 * base request. Each method turns a null response into an empty array; any error text comes back
 * through the out parameter.
 */
using 낣;
using 낰;

namespace 낰;

internal class FuturesRestClient : 낰내<낣냃, 낰넂, 낰냙, 낰넀, 낰넉>
{
    public FuturesRestClient(낣냜 settings)
        : base(settings)
    {
    }

    internal override 낣냃[] 낿(CancellationToken token, out String error)
    {
        var url = 낻내.RestEndpoint + a.az.넍();
        return 낿<낣냃[]>(url, token, out error) ?? new 낣냃[0];
    }

    internal override 낣냡[] 낿(낣냃 contract, CancellationToken token, out String error)
    {
        // The contract's Symbol is placed between two fixed path pieces.
        var url = $"{낻내.RestEndpoint}{a.az.냽()}{contract.Symbol}{a.az.냫()}";
        var response = 낿<낣냡[]>(url, token, out error);

        return response ?? new 낣냡[0];
    }

    internal override 낰널[] 낒(CancellationToken token, out String error)
    {
        var url = 낻내.RestEndpoint + a.az.냅();
        return 낿<낰널[]>(url, token, out error) ?? new 낰널[0];
    }
}
