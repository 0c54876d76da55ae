/*
 * A fixed-glyph down-arrow symbol note with no text area and no templates, whose colour follows
 * the selected theme's sell colour at creation and on every theme change.
 */
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class DownArrowDataCacheTool : SymbolNoteDataCacheTool
{
  public const string DOWN_ARROW_MARKER_CODE = "\ue944";

  public override DrawingType Type => DrawingType.ArrowDown; // was (DrawingType) 27: another enum's number

  public DownArrowDataCacheTool()
  {
    this.IsTemplateAllowed = false;
    this.Color = Application.Instance.Themes.SelectedTheme.SellColor;
    this.IsTextAreaExist = false;
  }

  /// <summary>
  /// Returns the same string as DOWN_ARROW_MARKER_CODE.
  /// </summary>
  public override string SymbolCode => "\ue944";

  public override void ThemeChanged(bool applyToTable)
  {
    base.ThemeChanged(applyToTable);
    // Applied after the base handler so the theme's sell colour replaces any colour the base sets.
    this.Color = Application.Instance.Themes.SelectedTheme.SellColor;
  }
}
