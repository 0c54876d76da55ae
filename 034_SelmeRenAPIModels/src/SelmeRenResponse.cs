/*
 * Generic reply envelope whose results member is parsed into the given result type.
 */
using System.Runtime.Serialization;

namespace SelmeRen.API.Models
{
	[DataContract]
	public class SelmeRenResponse<TResult> where TResult : SelmeRenResult
	{
        [DataMember(Name = "results")]
		public TResult Result { get; set; }
	}
}
