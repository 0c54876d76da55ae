/*
 * Account details payload that adds no members, so it binds exactly the JSON fields
 * AccountSummaryOanda declares.
 */
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
{
    internal class AccountDetails : AccountSummaryOanda
    {      
    }
}
