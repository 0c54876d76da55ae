/*
 * Lists the API plan levels; each member's Description attribute holds its display text.
 */
namespace PolygonVendor.Models
{
    /// <summary>
    /// API設定
    /// </summary>
    internal enum ApiPlan
    {
        /// <summary>
        /// None is 0, the value an unassigned ApiPlan field holds by default.
        /// </summary>
        [System.ComponentModel.Description("None")]
        None = 0,

        [System.ComponentModel.Description("Delayed")]
        Delayed = 1,

        [System.ComponentModel.Description("Real time")]
        RealTime = 2,
    }
}
