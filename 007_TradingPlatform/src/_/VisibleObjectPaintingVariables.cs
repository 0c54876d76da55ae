/*
 * Carries the painting mode passed to VisibleObject paint calls.
 */
namespace 너
{
    internal class VisibleObjectPaintingVariables
    {
        public VisibleObjectPaintingMode 낒냶냧;
    }
}
