/*
 * Option side strings start with a capital, so a case-sensitive comparison needs Put, not put.
 */
namespace SelmeRen.API.Models.Constants
{
    public static class SelmeRenOptionType
    {
        public const string PUT = "Put";
        public const string CALL = "Call";
    }
}
