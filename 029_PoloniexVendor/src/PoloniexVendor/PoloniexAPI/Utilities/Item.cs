namespace PoloniexVendor.PoloniexAPI.Utilities
{
	/// <summary>
	/// Representation of a name-value pair data structure
	/// </summary>
	internal struct Item
	{
		/// <summary>
		/// Placeholder for the name
		/// </summary>
		public string Name;

		/// <summary>
		/// Placehoder for the value
		/// </summary>
		private object value;

		/// <summary>
		/// The value as a string
		/// </summary>
		public string Value
		{
			get
			{
				// Doubles use the invariant culture so the decimal separator is always a dot, e.g.
				// 0.5 gives "0.5" on any machine locale. A null value throws here.
				if (value is double)
					return ((double)value).ToString(System.Globalization.CultureInfo.InvariantCulture);
				else
					return value.ToString();
			}
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="name">The name</param>
		/// <param name="value">The value</param>
		public Item(string name, object value)
		{
			Name = name;
			this.value = value;
		}
	}
}
