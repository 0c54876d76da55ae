/*
 * Holds one bracket group's saved state: whether it is enabled, its quantity mode and its brackets
 * in order.
 */
namespace OrderEntryPanel.ViewControllers.Brackets.Multiple
{
    using System.Collections.Generic;

    public class BracketsContainer
    {
        public bool Enabled { get; set; }
        public QuantityMeasurement QuantityMeasurement { get; set; }
        public List<Bracket> ItemsList { get; set; }
    }
}
