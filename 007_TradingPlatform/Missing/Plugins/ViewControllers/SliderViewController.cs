namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    // Names (HTML ids, event names, setting keys) the class uses and the repository lacks: each is a marker made from its name.
    partial class SliderViewController
    {
        private const string dotPostfix = "{SliderViewController.dotPostfix}";
        private const string hoverClass = "{SliderViewController.hoverClass}";
        private const string mousedown = "{SliderViewController.mousedown}";
        private const string mouseenter = "{SliderViewController.mouseenter}";
        private const string mouseleave = "{SliderViewController.mouseleave}";
        private const string mousemove = "{SliderViewController.mousemove}";
        private const string mouseup = "{SliderViewController.mouseup}";
        private const string sliderPlatePostfix = "{SliderViewController.sliderPlatePostfix}";
        private const string sliderPostfix = "{SliderViewController.sliderPostfix}";
        private const string sliderProgressPostfix = "{SliderViewController.sliderProgressPostfix}";
        private const string wheel = "{SliderViewController.wheel}";
    }
}
