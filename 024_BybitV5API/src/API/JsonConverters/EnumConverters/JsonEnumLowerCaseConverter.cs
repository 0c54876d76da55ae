namespace BybitV5API.API.JsonConverters.EnumConverters
{
}
