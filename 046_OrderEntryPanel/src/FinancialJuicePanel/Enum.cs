using System;

namespace FinancialJuicePanel
{/// <summary>
 /// Enum of the widget used inside the Panel, Supported widgets are Headlines and EconomicCalender
 /// </summary>
    internal enum FinancialJuiceWidget
    {
        EconomicCalendar,
        Headlines,
    }


    internal enum FinancialJuiceEconomicCalendarWidgetDisplayMode
    {
        Standard,
        Table,
    }

}
