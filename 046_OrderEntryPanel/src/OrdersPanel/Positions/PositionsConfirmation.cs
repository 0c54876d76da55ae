/*
 * Supplies the confirmation prompts for the positions panel's bulk and selection actions. Most are
 * fixed strings, while the three that take a Table insert the number of selected items in square
 * brackets.
 */
#nullable disable
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Positions;

internal static class PositionsConfirmation
{
  public static string GetBreakEvenConfirmation(Table table)
  {
    // The count covers every selected table item, whatever object it holds, so it can differ from
    // the single position that BreakEvenSelected acts on.
    return $"Are you sure want to breakeven selected orders [{table.SelectedItems.Count}]?";
  }

  public static string GetCloseAllConfirmation() => "Are you sure want to close all positions?";

  public static string GetFlattenConfirmation()
  {
    return "Are you sure want to close all positions and cancel all orders?";
  }

  public static string GetReverseAllConfirmation()
  {
    return "Are you sure want to reverse all positions?";
  }

  public static string GetCloseNegativeConfirmation()
  {
    return "Are you sure want to close positions with negative Net P/L?";
  }

  public static string GetClosePositioveConfirmation()
  {
    return "Are you sure want to close positions with positive Net P/L?";
  }

  public static string GetCloseLongConfirmation()
  {
    return "Are you sure want to close positions with Side=long?";
  }

  public static string GetCloseShortConfirmation()
  {
    return "Are you sure want to close positions with Side=short?";
  }

  public static string GetCloseBySymbolConfirmation()
  {
    return "Are you sure want to close all positions by group of symbol + account?";
  }

  public static string GetCloseSelectedConfirmation(Table table)
  {
    // Reads SelectedItems.Count directly, so a null table or a null selection list throws here
    // instead of producing a count of zero.
    return $"Are you sure want to close selected [{table.SelectedItems.Count}] positions?";
  }

  public static string GetReverseBySymbolConfirmation()
  {
    return "Are you sure want to reverse all positions by group of symbol + account?";
  }

  public static string GetReverseSelectedConfirmation(Table table)
  {
    return $"Are you sure want to reverse selected [{table.SelectedItems.Count}] positions?";
  }

  public static string GetFlattenBySymbolAndAccountConfirmation()
  {
    return "Are you sure want to close all positions and cancel all orders by group of symbol + account?";
  }
}
