using System.Reflection;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The connections of the program: the vendor parts found in the program's folder, the connections they offer and
/// the live connections made from them. A vendor's static members run only when its connections are listed or used.
/// </summary>
public sealed partial class ConnectionsManager
{
    private readonly object locker = new();
    private readonly List<Connection> connections = new();
    private readonly Dictionary<string, Type> vendorTypesByName = new();
    private Type[] vendorTypes = Array.Empty<Type>();

    public Connection[] All
    {
        get
        {
            lock (this.locker)
                return this.connections.ToArray();
        }
    }

    public Connection[] Connected => this.All.Where(c => c.Connected).ToArray();

    public event EventHandler<ConnectionStateChangedEventArgs> ConnectionStateChanged;
    public event Action<Connection> ConnectionAdded;
    public event Action<Connection> ConnectionRemoved;

    internal void Initialize()
    {
        var types = PartsLoader.FindTypes<Vendor>()
            .Where(t => t.GetMethod("GetVendorMetaData", BindingFlags.Public | BindingFlags.Static, Type.EmptyTypes) != null)
            .ToArray();
        lock (this.locker)
            this.vendorTypes = types;
    }

    /// <summary>A connection the program makes for its own use, served by the named vendor.</summary>
    public ConnectionInfo CreateTechnicalConnectionInfo(string name, string vendorName, IList<SettingItem> settings)
        => new() { Name = name, VendorName = vendorName, Settings = settings ?? new List<SettingItem>(), IsTechnical = true };

    public Connection CreateConnection(ConnectionInfo info)
    {
        var connection = new Connection(info);
        connection.ConnectingProgressChanged += (sender, e) => this.ConnectionConnectingProgressChanged?.Invoke(sender, e);
        lock (this.locker)
            this.connections.Add(connection);
        this.ConnectionAdded?.Invoke(connection);
        return connection;
    }

    public void RemoveConnection(Connection connection)
    {
        bool removed;
        lock (this.locker)
            removed = this.connections.Remove(connection);
        if (!removed)
            return;

        connection.Disconnect();
        this.ConnectionRemoved?.Invoke(connection);
    }

    internal void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
        => this.ConnectionStateChanged.InvokeSafely(connection, e);

    /// <summary>The metadata of the vendor type, read from its static GetVendorMetaData.</summary>
    internal static VendorMetaData GetMetaData(Type vendorType)
        => vendorType.GetMethod("GetVendorMetaData", BindingFlags.Public | BindingFlags.Static, Type.EmptyTypes)?.Invoke(null, null) as VendorMetaData;

    /// <summary>
    /// Creates the vendor that calls itself by that name. Types whose constant fields or class name carry the name are
    /// asked first, so the statics of unrelated vendors are run only when no such type answers.
    /// </summary>
    internal Vendor CreateVendor(string vendorName)
    {
        Type vendorType;
        lock (this.locker)
            this.vendorTypesByName.TryGetValue(vendorName, out vendorType);

        if (vendorType == null)
        {
            Type[] candidates;
            lock (this.locker)
                candidates = this.vendorTypes;

            string compactName = vendorName.Replace(" ", string.Empty);
            var ordered = candidates
                .OrderBy(t => HasConstant(t, vendorName) ? 0 : t.Name.StartsWith(compactName, StringComparison.OrdinalIgnoreCase) ? 1 : 2);

            foreach (var type in ordered)
            {
                VendorMetaData metaData;
                try
                {
                    metaData = GetMetaData(type);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, $"Vendor {type.FullName} can't describe itself");
                    continue;
                }

                if (metaData?.VendorName == null)
                    continue;

                lock (this.locker)
                    this.vendorTypesByName.TryAdd(metaData.VendorName, type);

                if (metaData.VendorName == vendorName)
                {
                    vendorType = type;
                    break;
                }
            }
        }

        return vendorType == null ? null : (Vendor)Activator.CreateInstance(vendorType, nonPublic: true);
    }

    private static bool HasConstant(Type type, string value)
    {
        try
        {
            return type.GetFields(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static)
                .Any(f => f.IsLiteral && f.FieldType == typeof(string) && (string)f.GetRawConstantValue() == value);
        }
        catch (Exception)
        {
            return false;
        }
    }
}
