using TPRAccess;

namespace TaiPanVendor.RTD.ConnectionManagement;

/// <summary>An option series of the options matrix: the underlying symbol and the matrix element (sequence number,
/// strike, termination date) that the vendor turns into an option symbol.</summary>
internal class ProductReference
{
	public TPRSymbol TPRSymbol { get; }
	public TPROptionsMatrixElement Reference { get; }

	public ProductReference(TPRSymbol symbol, TPROptionsMatrixElement reference)
	{
		TPRSymbol = symbol;
		Reference = reference;
	}
}
