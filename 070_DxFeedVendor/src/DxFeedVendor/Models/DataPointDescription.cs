/*
 * JSON description of one screener data point: instrument category, signature, name, a parameter
 * array and a DataPointType. Each member is a plain settable property bound to the key in its
 * attribute.
 */
using Newtonsoft.Json;
using DxFeedVendor.Entities;

namespace DxFeedVendor.Models
{
	internal class DataPointDescription
	{
		private string underlying;

		private string signature;

		private string name;

		private DataPointParameter[] parameters;

		private DataPointType type;

		/// <summary>
		/// The C# name differs from its key: Underlying is read from and written to
		/// "instrumentCategory".
		/// </summary>
		[JsonProperty("instrumentCategory")]
		public string Underlying
		{
			get
			{
				return underlying;
			}
			set
			{
				underlying = value;
			}
		}

		[JsonProperty("signature")]
		public string Signature
		{
			get
			{
				return signature;
			}
			set
			{
				signature = value;
			}
		}

		[JsonProperty("name")]
		public string Name
		{
			get
			{
				return name;
			}
			set
			{
				name = value;
			}
		}

		[JsonProperty("parameters")]
		public DataPointParameter[] Parameters
		{
			get
			{
				return parameters;
			}
			set
			{
				parameters = value;
			}
		}

		[JsonProperty("type")]
		public DataPointType Type
		{
			get
			{
				return type;
			}
			set
			{
				type = value;
			}
		}
	}
}
