/*
 * Defines the account-flatten panel button: the constructor registers it under the
 * "account_flatten" key with its menu, settings, full, slim and tooltip texts and the callback to
 * run, and IsAllowed adds the view model's EnableFlatten permission to the base checks.
 */
using System;
using OrderEntryPanel.ViewModels;

namespace OrderEntryPanel.Business.ButtonActions
{
    public class AccountFlattenButtonAction: ButtonAction
    {
        #region Constructors
        public AccountFlattenButtonAction(Action<object> action) : base("account_flatten", action) 
        {
            ContextMenuName = "Account flatten";
            SettingsText = "Show account flatten";
            FullText = "Account flatten";
            SlimText = "AFlat.";
            Tooltip = "Close all positions and cancel all orders by account";
        }
        #endregion

        #region Overrides

        /// <summary>
        /// Both checks must pass; the base check runs first and short-circuits, so EnableFlatten is
        /// read only when the base allows the button.
        /// </summary>
        private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
        {
            return base.IsAllowed(viewModel)
                   && viewModel.AllowedOperations.EnableFlatten;
        }
        #endregion
    }
}
