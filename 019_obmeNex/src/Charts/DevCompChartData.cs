/*
 * Sealed, concrete chart data that adds no members to the base state.
 */
using NLog;

namespace obmeNex.Charts
{
  public sealed class DevCompChartData : BaseChartData
  {
  }
}
