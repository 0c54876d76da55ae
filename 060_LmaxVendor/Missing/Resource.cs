namespace LMAXVendor
{
    /// <summary>
    /// Accessors of the browser accounts' hidden resource table (addresses, scripts, separators, texts). The table is
    /// not in the repository and is not decoded: each returns a marker made from its own name.
    /// </summary>
    internal static class Resource
    {
        internal static string 回調 => "{回調}";
        internal static string 要求 => "{要求}";
        internal static string 角色 => "{角色}";
        internal static string 去市 => "{去市}";
        internal static string 활동 => "{활동}";
        internal static string 市场 => "{市场}";
        internal static string 钞 => "{钞}";
        internal static string 基础知识 => "{基础知识}";
        internal static string 按_发送请求ED => "{按_发送请求ED}";
        internal static string 秘密_订阅地址 => "{秘密_订阅地址}";
        internal static string 基于演示 => "{基于演示}";
        internal static string 硬币计价配对号 => "{硬币计价配对号}";
        internal static string 开始时间_模式 => "{开始时间_模式}";
        internal static string 结束时间_模式 => "{结束时间_模式}";
        internal static string 回调错误 => "{回调错误}";
    }
}
