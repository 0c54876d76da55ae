/*
 * Declares one method that returns a sequence of destination strings for a symbolId.
 */
using System.Collections.Generic;

namespace InteractiveBrokersVendor
{
	interface IGetAllDestinations
	{
		IEnumerable<string> GetAllDestinations(string symbolId);
	}
}
