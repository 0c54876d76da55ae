// a namespace TabbedGridPanelExcludingChildType.cs imports and uses nothing of (declared so the import resolves).
namespace BindPanel.Misc { }
