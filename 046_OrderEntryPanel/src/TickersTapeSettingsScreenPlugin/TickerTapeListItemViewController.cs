/*
 * Controls one row of the ticker tape symbol list: a checkbox labelled with the symbol's name and
 * a remove button. A remove click is passed on as OnRemoveClick carrying this row, so the owner
 * decides what removal does. Index asks the page, through a script, where the row's element sits
 * among its parent's children.
 */
namespace TickersTapeSettingsScreenPlugin
{
	using System;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

	internal class TickerTapeListItemViewController : TemplateViewController
	{
		private readonly CheckBoxViewController checkboxController;
		private readonly ButtonViewController removeButtonController;

		public Symbol Symbol { get; private set; }

		public event Action<TickerTapeListItemViewController> OnRemoveClick;

		/// <summary>
		/// Runs a script in the page that finds this row's element and returns its position among
		/// the children of 'itemsScope', or -1 when the element is not found. It returns null when
		/// the evaluation fails or the result is not an int. The id is hardcoded, so rows created
		/// with another parentId get -1 or a wrong position.
		/// </summary>
		public int? Index
		{
			get
			{
				var script = "function GetIndex() { var elem = document.getElementById('this.ElementId'); if (elem != null) { var nodes = Array.prototype.slice.call(document.getElementById('itemsScope').children); return nodes.indexOf(elem); } else { return -1; } } GetIndex();".Replace("this.ElementId", base.ElementId);
				
				var response = this.BindedObject.GetHtmlValue(script, HtmlGetValueAction.Eval);

				if (!response.Success || !(response.Result is int index)) 
					return null;

				return index;
			}
		}

		protected override string MainElementId => this.ElementId;

		/// <summary>
		/// The default parentId "itemsScope" must match the container id used by the Index script.
		/// </summary>
		public TickerTapeListItemViewController(IHtmlBindable bindedObject, Symbol symbol, string templateName = "elementItem", string parentId = "itemsScope")
			: base(bindedObject, templateName, parentId)
		{
			this.Symbol = symbol;

			this.checkboxController = new CheckBoxViewController(this.BindedObject, this.ElementId + ":checkbox");
			this.removeButtonController = new ButtonViewController(this.BindedObject, this.ElementId + ":remove");
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();

			this.checkboxController.Initialize();
			this.removeButtonController.Initialize();
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();

			// The label is set at populate time from the Symbol given to the constructor, so a row
			// always shows that one symbol.
			this.checkboxController.Label = this.Symbol.Name;
		}

		protected override void SubscribeEvents()
		{
			base.SubscribeEvents();

			this.removeButtonController.Click += this.RemoveButtonController_Click;
		}

		protected override void UnsubscribeEvents()
		{
			base.UnsubscribeEvents();

			this.removeButtonController.Click -= this.RemoveButtonController_Click;
		}

		public override void Dispose()
		{
			this.checkboxController.Dispose();
			this.removeButtonController.Dispose();

			base.Dispose();
		}

		private void RemoveButtonController_Click(object sender, EventArgs e)
		{
			this.OnRemoveClick?.Invoke(this);
		}
	}
}
