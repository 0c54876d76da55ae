using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.TableFilterControllers;

/// <summary>
/// The row-colouring action's editor (absent from the repository): the cell-colouring editor's colour pickers and
/// column choice, for an action that colours the whole row.
/// </summary>
public class ColoringRowActionTemplateViewController : CloringCellActionTemplateViewController
{
    public ColoringRowActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType, ActionWrapper actionWrapper, List<ColumnBaseInformation> columns, string parentId = null)
        : base(bindedObject, actionType, actionWrapper, columns, parentId)
    { }
}
