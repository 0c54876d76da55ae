/*
 * Toolbar lookup item that shows the selected account's name, with a lock icon when the account
 * reports itself locked, and opens the accounts list plugin when clicked. The click hands the
 * plugin a callback; when the plugin picks an account, the callback raises a one-shot flag so that
 * the SelectedAccount setter also sends a command recording the last selected account, while other
 * assignments do not send it. Privacy settings decide whether the name is passed through name
 * processing and whether the connection name is blanked. Changes to privacy settings or custom
 * account properties only mark the toolbar for redraw, and the subscriptions made in the
 * constructor are removed in Dispose.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public sealed class ToolBarRendererAccountItem : ToolBarRendererBaseLookupItem
    {
        /// <summary>
        /// Set only by CallBackSelectObject and cleared as soon as the command is sent, so it tells
        /// a pick made in the accounts list apart from any programmatic assignment.
        /// </summary>
        private bool manualChange;

        #region Public properties
        public Account SelectedAccount
        {
            get
            {
                return SelectedObject as Account;
            }
            set
            {
                // Assigning the base property first recalculates the cached connection name, marks
                // the toolbar dirty and raises ValueChanged before the command goes out; the flag
                // is then cleared so the next programmatic set stays silent.
                SelectedObject = value;
                if (manualChange)
                {
                    Application.Instance.SendCommand(new ApplicationCommandSetLastSelectedAccount() { Account = value });
                    manualChange = false;
                }
            }
        }

        public PluginDataObjectFilterHandler DataObjectFilter { get; set; }
        #endregion

        #region Overrides of ToolBarRendererBaseLookupItem
        /// <summary>
        /// True only when the selection is an Account and IsLocked returns true; a null or
        /// non-account selection gives false, so no icon is drawn.
        /// </summary>
        protected override bool HaveIcon => (SelectedObject as Account)?.IsLocked() == true;
        protected override string Icon => AssemblyResources.IconManager.Lock();

        protected override string MainText
        {
            get
            {
                // Empty for a null selection or for a selected object that is not an Account,
                // because SelectedAccount uses an "as" cast.
                if (SelectedAccount == null)
                {
                    return string.Empty;
                }

                var accountName = SelectedAccount.GetCurrentName();
                if (!Application.Instance.PrivacySettings.HideAccountName)
                {
                    return accountName;
                }

                return Application.Instance.PrivacySettings.ProcessAccountName(accountName);
            }
        }

        /// <inheritdoc />
        protected override string CachedConnectionName
        {
            get
            {
                // When account names are hidden the connection name is blanked as well, and the
                // base Draw skips secondary text whenever this is null or empty.
                if (!Application.Instance.PrivacySettings.HideAccountName)
                {
                    return base.CachedConnectionName;
                }

                return string.Empty;
            }
        }
        #endregion

        #region Overrides of ToolBarRendererBaseItem
        public ToolBarRendererAccountItem()
        {
            // Both sources share one handler, which only requests a redraw, because MainText and
            // CachedConnectionName read the settings each time Draw runs.
            Application.Instance.PrivacySettings.ParametersChanged += PrivacySettingsParametersChanged;
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged += PrivacySettingsParametersChanged;
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            // Detaches the same handler from both singletons, so that their events no longer refer
            // to this item after disposal.
            Application.Instance.PrivacySettings.ParametersChanged -= PrivacySettingsParametersChanged;
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged -= PrivacySettingsParametersChanged;
            base.Dispose();
        }
        #endregion

        public AccountLookupViewControllerFiltration Filtration { get; set; }

        protected override void MouseClickAction()
        {
            base.MouseClickAction();
            // parentToolbar is dereferenced without a null check here. The popup is placed 8
            // pixels up and left of the item's top-left corner in screen coordinates: an item at
            // (100, 5) gives a screen point for (92, -3).
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = AssemblyResources.PluginNames.AccountsList,
                Parameters = new PluginParameters()
                .Add(AssemblyResources.PluginParameterConstants.LatestItemPositionTag, parentToolbar.PointToScreen(ClientRectangle.X - 8, ClientRectangle.Y - 8))
                .Add(AssemblyResources.PluginParameterConstants.ObjectFilter, DataObjectFilter)
                .Add(AssemblyResources.PluginParameterConstants.CurrentAccountTag, SelectedAccount)
                .Add(AssemblyResources.PluginParameterConstants.AccountLookupActionTag, (Action<Account>)CallBackSelectObject)
                .Add(AssemblyResources.PluginParameterConstants.AccountLookupViewControllerFiltration, Filtration)
            });
        }

        protected override List<NativeMenuItem> GetContextMenuItems()
        {
            return new List<NativeMenuItem>()
            {
                new NativeMenuItem
                {
                    Text = loc._(AssemblyResources.LocalizationKeys.CopyAccountName),
                    Action = MenuItem_copyToClipboard
                }
            };
        }

        private void PrivacySettingsParametersChanged()
        {
            parentToolbar?.BGisDirty();
        }

        private void CallBackSelectObject(Account account)
        {
            manualChange = true;
            SelectedAccount = account;
        }

        private void MenuItem_copyToClipboard(NativeMenuItem obj)
        {
            try
            {
                if (SelectedAccount != null)
                {
                    // Copies the raw Name, not the privacy-processed MainText, so the clipboard
                    // receives the real name even when HideAccountName is on; any exception from
                    // the clipboard call is swallowed.
                    Owner?.Window?.ClipboardManager?.SetTextToClipboard(SelectedAccount.Name);
                }
            }
            catch
            {

            }
        }
    }
}
