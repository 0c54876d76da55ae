using System.Collections.Generic;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
	/// <summary>
	/// Response ticket part of PushAPI responses
	/// </summary>
	internal class ApiResponseTicket
	{
		/// <summary>
		///  Channel id, same as in <see cref="PoloniexPushBase.Argument"/>
		/// </summary>
		public string Id;

		/// <summary>
		/// Array of response parts to be sent
		/// </summary>
		public List<Item> Parameters;

		/// <summary>
		/// Optional hash value used to validate the record
		/// </summary>
		public string Hash;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="id">Response ticket id</param>
		/// <param name="parameters">Response as name-value pairs</param>
		public ApiResponseTicket(string id, params Item[] parameters)
		{
			// Id is matched against PoloniexPushBase.Argument, so it must use the same channel
			// text.
			Id = id;
			// Copies the params array into a list, so adding parameters later leaves the caller's
			// array unchanged.
			Parameters = new List<Item>(parameters);
			// Hash stays null until processing sets it; AsyncBufferedProcessor.PushAsync polls for
			// this change.
			Hash = null;
		}
	}
}
