/*
 * Defines the states a workspace and the updater can be in, the release channel, and an internal
 * contract for a value that keeps its previous and current state and raises an event when it
 * changes. Each alias in the updater enum reuses an existing value, so it compares equal to its
 * base state.
 */
using TradingPlatform.BusinessLayer;
using System.IO.Compression;
using System.Runtime.Versioning;
using System.Security.Cryptography;
using BL = TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer
{
    public enum WorkspaceState
    {
        NotInitialized,
        Initialized
    }

    public enum VersionManagerState
    {
        VersionIsUpToDate,
        CheckingForUpdates,
        NewVersionIsAvailable,
        Downloading,
        Extracting,
        ReadyForUpdate,
        // 046's host panels (force update, control center, about screen, status bar) name the same states otherwise;
        // UpdateFailed and Unknown this updater never sets (a failed download goes back to NewVersionIsAvailable).
        UpToDate = VersionIsUpToDate,
        WaitForConnection = CheckingForUpdates,
        UpdateAvailable = NewVersionIsAvailable,
        AvailableForDownload = NewVersionIsAvailable,
        Actual = NewVersionIsAvailable,
        UpdateDetected = Downloading,
        WaitForDownload = Downloading,
        ExtractionStarted = Extracting,
        ExtractionCompleted = ReadyForUpdate,
        Ready = ReadyForUpdate,
        /// <summary>
        /// This takes the value after ReadyForUpdate (5), so UpdateFailed is 6 and Unknown is 7; a
        /// member added before them shifts both.
        /// </summary>
        UpdateFailed,
        Unknown
    }

    /// <summary>
    /// The contract name and the EnumMember attributes let data-contract serializers write Stable
    /// and Beta by name.
    /// </summary>
    [System.Runtime.Serialization.DataContract(Name = "versionType")]
    public enum VersionType
    {
        [System.Runtime.Serialization.EnumMember]
        Stable,
        [System.Runtime.Serialization.EnumMember]
        Beta
    }
}
namespace TradingPlatform.PresentationLayer.Internal
{
    enum TriState
    {
        First,
        Second,
        Third
    }
    /// <summary>
    /// Because this extends IDisposable, holders of an observable value are expected to dispose it.
    /// </summary>
    interface IObservableValue: System.IDisposable
    {
        System.IComparable PreviousValue { get; }
        System.IComparable Value { get; }
        event System.EventHandler ValueChanged;
        void Update();
    }
}
