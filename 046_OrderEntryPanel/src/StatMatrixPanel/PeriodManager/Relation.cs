/*
 * Holds a minimum and a maximum of any type. Callers here treat both ends as inclusive, and
 * nothing checks that the minimum is not above the maximum.
 */
namespace StatMatrixPanel.PeriodManager
{
    internal class Relation<T>
    {
        public Relation(T min, T max)
        {
            this.MinRange = min;
            this.MaxRange = max;
        }
        public T MinRange { get; set; }
        public T MaxRange { get; set; }
    }
}
