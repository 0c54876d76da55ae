/*
 * Holds exchange-times enums and IService. The TimeFormat values equal the hour count, 12 or 24.
 */
namespace ExchangeTimesPanel.Models
{
    internal enum CreationType
    {
        System,
        Specific
    }

    internal enum ExchangeStatus
    {
        Undefined,
        Closed,
        Open
    }

    internal enum TimeFormat
    {
        HourClock12 = 12,
        HourClock24 = 24
    }

    /// <summary>
    /// A single IsChanged check for services.
    /// </summary>
    interface IService
    {
        bool IsChanged();
    }
}
