/*
 * Extends the small plugin icon by also writing the plugin's localized title into the
 * "<ElementId>_name" element when populated. The public constructor uses the "PluginIconLarge"
 * template, and the protected ones let subclasses choose the template and parent.
 */
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public class PluginIconLargeViewController : PluginIconSmallViewController {
	private const string ObjectDescription = "name";

	public PluginIconLargeViewController(IHtmlBindable bindedObject, IPluginInfoBase pluginInfo) : this(bindedObject, pluginInfo, "PluginIconLarge") { }

	protected PluginIconLargeViewController(IHtmlBindable bindedObject, IPluginInfoBase pluginInfo, string templateName) : base(bindedObject, pluginInfo, templateName) { }

	protected PluginIconLargeViewController(IHtmlBindable bindedObject, IPluginInfoBase pluginInfo, string templateName, string parentId) : base(bindedObject, pluginInfo, templateName, parentId) { }

	protected override void OnPopulate() {
		base.OnPopulate();
		BindedObject.UpdateHtml(ElementId + "_name", HtmlAction.SetInnerHtml, PluginInfo.LocalizedTitle);
	}
}
