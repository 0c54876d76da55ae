/*
 * Holds the two settings for shortening displayed prices: whether to cut, and how many digits.
 * ParametersChangd is raised only when a setter receives a value different from the current one,
 * so assigning the same value again triggers nothing.
 */
#nullable disable
namespace TimeAndSalesPanel
{
    internal class TimeAndSalesPanelCutPriceOptions
    {
        #region Properties

        private bool cutPrice;
        public bool CutPrice
        {
            get => cutPrice;
            set
            {
                if (cutPrice != value)
                {
                    cutPrice = value;
                    ParametersChangd?.Invoke();
                }
            }
        }

        private int cutDigitsCount;
        public int CutDigitsCount
        {
            get => cutDigitsCount;
            set
            {
                if (cutDigitsCount != value)
                {
                    cutDigitsCount = value;
                    ParametersChangd?.Invoke();
                }
            }
        }

        #endregion Properties

        public event Action ParametersChangd;
    }
}
