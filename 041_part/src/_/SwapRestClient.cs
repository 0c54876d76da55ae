/*
 * Builds swap REST URLs from the endpoint and fixed path pieces and passes them to the generic
 * base request. Each method turns a null response into an empty array, and any error text comes
 * back through the out parameter.
 */
using 낣;
using 낰;

namespace 낰;

internal class SwapRestClient : 낰내<낣냗, 낣넏, 낰냙, 낰넀, 낰넉>
{
    public SwapRestClient(낣냜 settings)
        : base(settings)
    {
    }

    internal override 낣냗[] 낿(CancellationToken token, out String error)
    {
        var url = 낻내.RestEndpoint + a.az.낒낒();
        return 낿<낣냗[]>(url, token, out error) ?? new 낣냗[0];
    }

    internal override 낣냡[] 낿(낣냗 contract, CancellationToken token, out String error)
    {
        // The URL uses the contract's ContractCode, not a symbol name.
        var url = $"{낻내.RestEndpoint}{a.az.낒낭()}{contract.ContractCode}{a.az.냫()}";
        var response = 낿<낣냡[]>(url, token, out error);

        return response ?? new 낣냡[0];
    }

    internal override 낰널[] 낒(CancellationToken token, out String error)
    {
        var url = 낻내.RestEndpoint + a.az.낒넌();
        return 낿<낰널[]>(url, token, out error) ?? new 낰널[0];
    }
}
