/*
 * Splits a comma-separated account string into names and drops empty pieces, so "A,,B," yields two
 * entries.
 */
using System.Linq;

namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageManagedAccounts : IBMessage
    {
        public readonly string[] AccountsList;

        public IBMessageManagedAccounts(string managedAccounts)
        {
            AccountsList = managedAccounts.Split(new[] { ',' }, System.StringSplitOptions.RemoveEmptyEntries).ToArray();
        }
    }
}
