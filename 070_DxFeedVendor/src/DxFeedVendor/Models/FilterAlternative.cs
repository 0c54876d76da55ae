using System.Collections.Generic;
using Newtonsoft.Json;

namespace DxFeedVendor.Models
{
	/// <summary>
	/// JSON record of one filter alternative: a predicate string, a list of argument strings, and a
	/// negation flag that is bound to the "not" key rather than "isNot".
	/// </summary>
	internal class FilterAlternative
	{
		private bool isNot;

		private string predicate;

		private IList<string> args;

		[JsonProperty("not")]
		public bool IsNot
		{
			get
			{
				return isNot;
			}
			set
			{
				isNot = value;
			}
		}

		[JsonProperty("predicate")]
		public string Predicate
		{
			get
			{
				return predicate;
			}
			set
			{
				predicate = value;
			}
		}

		[JsonProperty("args")]
		public IList<string> Args
		{
			get
			{
				return args;
			}
			set
			{
				args = value;
			}
		}
	}
}
