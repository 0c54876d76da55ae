using System.Runtime.InteropServices;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Provides management functionality for creating and accessing native window factory instances for the current
/// platform.
/// </summary>
/// <remarks>The NativeWindowFactoryManager class enables developers to obtain an appropriate native window
/// factory based on the application's platform. Usage typically involves calling GetCurrentNativeWindowFactory to
/// retrieve a factory instance tailored to the current operating system.</remarks>
public class NativeWindowFactoryManager
{
    /// <summary>
    /// Returns the <see cref="INativeWindowFactory"/>.
    /// Current implementation provides only WinForms implementation.
    /// </summary>
    /// <returns>The <see cref="INativeWindowFactory"/> instance.</returns>
    /// <exception cref="Exception">Thrown on unsupported platform.</exception>
    public static INativeWindowFactory GetCurrentNativeWindowFactory()
    {
        // The factory is created anew on every call; nothing is cached.
        string directory = Core.PlatformPath;
        Type windowFactoryType = null;

        if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
        {
            // The backslash path is fine here because this branch runs only on Windows.
            directory = Path.Combine(directory, @"PluginDispatcher\WinForms");

            // Load from DLL
            windowFactoryType = (Type)AssemblyLoader.LoadTypes(directory, typeof(INativeWindowFactory)).FirstOrDefault();
        }
        else
        {
            // Handle other platforms (Linux, macOS)
            throw new Exception("This plugin is not supported for the current platform.");
        }

        // Also thrown when the folder holds no type implementing the factory interface.
        if (windowFactoryType == null)
            throw new Exception($"This plugin is not supported for the current platform.");

        // The type needs a public parameterless constructor, or this call throws.
        object windowFactoryInstance = Activator.CreateInstance(windowFactoryType);

        return windowFactoryInstance as INativeWindowFactory;
    }
}
