/*
 * Large plugin icon that can be hidden with the "hidden" CSS class while staying in the page. It
 * also records when it has been removed, which lets the owning group check whether any of its
 * icons are left.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SideBarPlugin.ViewControllers
{
    public class HidableIconControler : PluginIconLargeWithFavoriteViewController
    {
        private bool isHidden;
        public bool IsHidden
        {
            get { return isHidden; }
            set
            {
                // The flag is stored before the class is changed, so the getter and the page agree
                // after each set.
                isHidden = value;
                if (value)
                {
                    AddClass("hidden", ElementId);
                }
                else
                {
                    RemoveClass("hidden", ElementId);
                }
            }
        }

        public bool IsRemoved { get; private set; }

        public HidableIconControler(IHtmlBindable bindedObject, IPluginInfoBase info, string templateName, string parentId) :
            base(bindedObject, info, templateName, parentId)
        {
        }

        public override void Remove()
        {
            // Set before the base removal runs.
            IsRemoved = true;
            base.Remove();
        }
    }
}
