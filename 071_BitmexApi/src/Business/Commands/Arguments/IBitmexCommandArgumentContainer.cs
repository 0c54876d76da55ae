/*
 * Common shape of command arguments; Argument is the object that is written into the args array.
 */
namespace Bitmex.Api.Business.Commands.Arguments
{
	public interface IBitmexCommandArgumentContainer
	{
		object Argument { get; }
	}
}
