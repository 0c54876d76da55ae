namespace 너
{
    /// <summary>
    /// Carries drawing context to a marker's render call.
    /// </summary>
    internal class 너낺
    {
        public 너남 낒냶냧;
    }
}
