// Missing from the repository: the other half of the partial WPFChromiumCreator, GetProcessorID, which GetDeviceId
// calls for the serial numbers of the baseboard, processor and OS. It reads the WMI class's property (System.Management)
// and joins the values of all instances; an empty string when WMI can't answer.
using System.Management;

namespace WPFCreator;

public sealed partial class WPFChromiumCreator
{
    private static string GetProcessorID(string property, string wmiClass)
    {
        try
        {
            using var searcher = new ManagementObjectSearcher($"SELECT {property} FROM {wmiClass}");
            var values = new List<string>();
            foreach (ManagementObject obj in searcher.Get())
                using (obj)
                    values.Add(obj[property]?.ToString()?.Trim() ?? string.Empty);
            return string.Join(string.Empty, values);
        }
        catch (Exception ex)
        {
            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
            return string.Empty;
        }
    }
}
