/*
 * Ends the process with exit code 0 when two assemblies differ in product name or in version. Both
 * values are strings read by the attribute helpers in AssemlyExtensions and compared with ordinary
 * string equality.
 */
using System;
using System.Reflection;
using System.Runtime;
using System.Runtime.CompilerServices;

namespace SertificateValidatorShared;

#warning Внимание! Любое внесение изменений в этот код повлечет поломку Starter! Перед внесением любых изменений необходимо обратиться к разработчику Starter. Поломанный Starter будет отвечать за простой пользователей и ваш простой в том числе!
internal static class AssembliesSameBuildValidator
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void CheckIsSameBuild(Assembly x, Assembly y)
    {
        //Сверка имен сборок
        if (x.GetProduct() != y.GetProduct())
        {
            Environment.Exit(0);
        }

        //Сверка версий сборок
        if (x.GetVersion() != y.GetVersion())
        {
            Environment.Exit(0);
        }
    }
}
