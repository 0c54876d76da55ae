/*
 * Event payload that carries one received data message, typed as the non-generic base.
 */
using System;

namespace Bitmex.Api.Business
{
	public class BitmexEventArgs : EventArgs
	{
		public BitmexDataMessage DataMessage { get; set; }
	}
}
