/*
 * Wraps a plain value such as a string, int or long, so it can sit in a command argument list and
 * be serialized unchanged.
 */
namespace Bitmex.Api.Business.Commands.Arguments
{
	public class GenericBitmexCommandArgumentContainer<T> : IBitmexCommandArgumentContainer
	{
		private readonly T argument;

		public object Argument => argument;


		public GenericBitmexCommandArgumentContainer(T argument)
		{
			this.argument = argument;
		}
	}
}
