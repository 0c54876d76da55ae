/*
 * A fixed-glyph up-arrow symbol note with no text area and no templates, whose colour follows the
 * selected theme's buy colour at creation and on every theme change.
 */
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class UpArrowDataCacheTool : SymbolNoteDataCacheTool
{
  public const string UP_ARROW_MARKER_CODE = "\ue943";

  public override DrawingType Type => DrawingType.ArrowUp; // was (DrawingType) 26: another enum's number

  public UpArrowDataCacheTool()
  {
    this.IsTemplateAllowed = false;
    this.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
    this.IsTextAreaExist = false;
  }

  /// <summary>
  /// Returns the same string as UP_ARROW_MARKER_CODE.
  /// </summary>
  public override string SymbolCode => "\ue943";

  public override void ThemeChanged(bool applyToTable)
  {
    base.ThemeChanged(applyToTable);
    // Applied after the base handler so the theme's buy colour replaces any colour the base sets.
    this.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
  }
}
