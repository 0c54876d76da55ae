/*
 * Names two limit kinds, IP and UserId, fixed at 0 and 1.
 */
namespace BinanceAPI.Clients.Models.ApiLimits
{
	public enum BinanceApiLimitType
	{
		IP = 0,
		UserId = 1,
	}
}
