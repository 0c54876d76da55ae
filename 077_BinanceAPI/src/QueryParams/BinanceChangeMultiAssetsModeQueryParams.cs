/*
 * Toggles multi-assets margin with a value that is fixed once at construction.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceChangeMultiAssetsModeQueryParams : BinanceQueryParams
    {
        /// <summary>
        /// Getter-only and non-nullable, so the constructor's true or false is always sent.
        /// </summary>
        [AliasAs("multiAssetsMargin")] 
        public bool IsMultiAssetsModeEnabled { get; }

        public BinanceChangeMultiAssetsModeQueryParams(bool isMultiAssetsModeEnabled)
        {
            IsMultiAssetsModeEnabled = isMultiAssetsModeEnabled;
        }
    }
}
