// Stands in for an absent holder of 056_TDAmeritradeVendor (its data is not in the repository). Every member
// returns a marker made from its own name; no text is guessed.
namespace TDAmeritradeVendor.Properties
{
    internal static class Resources
    {
        internal static string ACCESSLEVEL => "{ACCESSLEVEL}";
        internal static string ACCESSTOKEN => "{ACCESSTOKEN}";
        internal static string ACL => "{ACL}";
        internal static string APPID => "{APPID}";
        internal static string AUTHORIZED => "{AUTHORIZED}";
        internal static string BEGINCONNE => "{BEGINCONNE}";
        internal static string BELO => "{BELO}";
        internal static string BOX => "{BOX}";
        internal static string BTRD => "{BTRD}";
        internal static string BXOF => "{BXOF}";
        internal static string BXPH => "{BXPH}";
        internal static string BXTN => "{BXTN}";
        internal static string CBOE => "{CBOE}";
        internal static string CBTR => "{CBTR}";
        internal static string CDDOMAINID => "{CDDOMAINID}";
        internal static string CFXS => "{CFXS}";
        internal static string CHDV => "{CHDV}";
        internal static string CHECKED8 => "{CHECKED8}";
        internal static string CHECKED9 => "{CHECKED9}";
        internal static string CMES => "{CMES}";
        internal static string COMPANY => "{COMPANY}";
        internal const string CRCEV_ = "{CRCEV_}";
        internal static string DERY => "{DERY}";
        internal static string DUPLICATIT => "{DUPLICATIT}";
        internal static string DYMN => "{DYMN}";
        internal static string E => "{E}";
        internal static string EOFF => "{EOFF}";
        internal static string ERRORINITIA_ERROR => "{ERRORINITIA_ERROR}";
        internal static string EVENTMONIT => "{EVENTMONIT}";
        internal static string FPSX => "{FPSX}";
        internal static string GNME => "{GNME}";
        internal static string HEGX => "{HEGX}";
        internal static string HLE => "{HLE}";
        internal static string ISDELAYED => "{ISDELAYED}";
        internal static string LOCGROUP => "{LOCGROUP}";
        internal static string LOGIN => "{LOGIN}";
        internal static string MKTH => "{MKTH}";
        internal static string NQI => "{NQI}";
        internal static string NYSL => "{NYSL}";
        internal static string SAXO => "{SAXO}";
        internal static string SEAN => "{SEAN}";
        internal static string SEARCHFOCUS => "{SEARCHFOCUS}";
        internal static string SEGMENT => "{SEGMENT}";
        internal static string SUBS => "{SUBS}";
        internal static string TIMEOUTE => "{TIMEOUTE}";
        internal static string TIMESTAMP => "{TIMESTAMP}";
        internal static string TOKEN => "{TOKEN}";
        internal static string TRYSEND_ADMINLOGIN => "{TRYSEND_ADMINLOGIN}";
        internal static string USERAUTHEN => "{USERAUTHEN}";
        internal static string USERGROUP => "{USERGROUP}";
        internal static string USERID => "{USERID}";
        internal static string WSS => "{WSS}";
        internal static string WSS_astTDAalgoTD_ameritrad => "{WSS_astTDAalgoTD_ameritrad}";
        internal static string Y => "{Y}";
        internal static string YYYY_MMDD => "{YYYY_MMDD}";
        internal static string _0_1_2_3_8_10_11 => "{_0_1_2_3_8_10_11}";
        internal static string _7__8_8 => "{_7__8_8}";
    }
}
