namespace TaiPanVendor.RTD.ConnectionManagement;

/// <summary>A service type of the RTD server (TaiPanConstants) the vendor keeps by number; nothing reads its members.</summary>
internal class ServiceTypeReference
{
	public int ServiceType { get; }

	public ServiceTypeReference(int serviceType)
	{
		ServiceType = serviceType;
	}
}
