namespace TradingPlatform.BusinessLayer;

/// <summary>What the connections screen shows of a listed connection.</summary>
public partial class ConnectionInfo
{
    public ConnectionCreationType CreationType { get; set; }

    /// <summary>Logo of the connection (a path the page loads); none shows the page's own.</summary>
    public string ConnectionLogoURL { get; set; }

    public string Copyrights { get; set; }

    /// <summary>The vendor of this connection, found by its name.</summary>
    public VendorInfo VendorInfo => Core.Instance.Vendors.Vendors.FirstOrDefault(v => v.MetaData?.VendorName == this.VendorName);

    /// <summary>The settings the connection is made with (the vendor's parameters where it holds none).</summary>
    public IList<SettingItem> VendorSettings => this.Settings ?? this.VendorInfo?.ConnectionParameters;
}
