/*
 * Deserialization wrapper for the instruments array, which stays null when the key is missing.
 */
using Newtonsoft.Json;


namespace 넌
{
	class InstrumentsResponse
	{
		[JsonProperty("instruments")]
		public 냶.Instrument[] Instruments
		{
			get
			{
				return instruments;
			}
			set
			{
				instruments = value;
			}
		}

		냶.Instrument[] instruments;
	}
}
