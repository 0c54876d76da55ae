// The panels' view models import both System.ComponentModel and the core's DataBinding; their [Bindable] is the core's.
global using BindableAttribute = TradingPlatform.BusinessLayer.DataBinding.BindableAttribute;
