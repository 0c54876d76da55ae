// The base of the index-price reply (src/API/REST/Models/GateIOIndexPriceResponse.cs) and the balance type of the account
// info interface (src/Response_Logic/IGateIOAccountInfo.cs), absent from the first commit. Nothing reads a reply
// through its base or a balance through the interface, so they carry no members.
namespace GateIOVendor.API.REST.Models
{
    internal class GateIOMarketResponse
    {
    }
}

namespace GateIOVendor.Request_Logic
{
    internal interface IGateIOBalance
    {
    }
}
