/*
 * Three trace decisions: emit, suppress, or announce the budget was reached.
 */
namespace AlroRex.Services.ProductTree
{
    internal enum RcoTraceDecision { Emit, Suppress, AnnounceBudgetReached }
}
