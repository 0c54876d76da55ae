namespace AdvancedBracketsPlacingStrategy.Models
{
    static class AdvancedBrackets
    {
        /// <summary>
        /// The name of creator of the orders.
        /// </summary>
        public const string SENDING_SOURCE = nameof(AdvancedBracketsPlacingStrategy);
    }
}
