// Base of the Heiken-Ashi bar smoothers (Smoothing.BarSmoother), written from its callers: none of them uses a member of it.
namespace Infrastructure;

internal abstract class ComponentBase
{
}
