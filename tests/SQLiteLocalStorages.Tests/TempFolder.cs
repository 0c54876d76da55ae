namespace SQLiteLocalStorages.Tests;

/// <summary>A temporary folder for a test's storage files, removed with everything in it at the end.</summary>
internal sealed class TempFolder : IDisposable
{
    public string Path { get; } = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "043-tests-" + Guid.NewGuid().ToString("N"));

    public TempFolder() => Directory.CreateDirectory(this.Path);

    public string File(string name) => System.IO.Path.Combine(this.Path, name);

    public void Dispose()
    {
        // The provider pools no connections here, but a finalizer may still hold a file handle for a moment.
        GC.Collect();
        GC.WaitForPendingFinalizers();
        Directory.Delete(this.Path, true);
    }
}
