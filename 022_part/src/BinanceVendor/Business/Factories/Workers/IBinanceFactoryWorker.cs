/*
 * Declares a one-method contract that converts a TIn value into a TOut.
 */
namespace BinanceVendor.Business.Factories.Workers;

public interface IBinanceFactoryWorker<in TIn, out TOut>
{
    TOut Create(TIn data);
}
