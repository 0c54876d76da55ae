/*
 * Presents a plugin's alert definitions as SettingItem lists for the settings screen and writes
 * edits back. Ordinary alerts sit in one always-expanded group with add, remove and duplicate
 * actions, while the first filter alert is shown on its own; filter and search alerts stay out of
 * the group. Each change edits the plugin's list and reassigns it through TableAlertsData, which
 * stamps the plugin as command sender.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    using CommandLine;

    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Serialization;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Exporting;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.ContextMenu;
    using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
    using TradingPlatform.PresentationLayer.Plugins.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Services;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    /// <summary>
    /// Represents base plugin class. Common parent for all concrete plugin-classes.
    /// </summary>
    public abstract partial class Plugin : IPlugin, ISharedProperties, IThemeChanged
    {
        #region Inner Classes
        /// <summary>
        /// Holds no data of its own. Plugin creates an instance for each use, and everything lives
        /// in the owner's TableAlertsData.
        /// </summary>
        private class PluginAlertsSettings : ICustomizable
        {
            private const string f_copyPrefix = "Action ";
            private const string f_copyPostfix = " - clone";

            private readonly Plugin r_plugin;

            public PluginAlertsSettings(Plugin plugin)
            {
                r_plugin = plugin;
            }

            /// <summary>
            /// Needs TableAlertsData to be non-null. A failure in either part is logged, and only
            /// that part is left out of the result.
            /// </summary>
            public IList<SettingItem> Settings
            {
                get
                {
                    IList<SettingItem> settings = new List<SettingItem>();
                    try
                    {
                        // The add action on the group header creates a new alert with
                        // CreateNewAlert; its name is returned to the settings screen.
                        var visualGroup = new SettingItemVisualGroup(loc._(loc.Provider.PanelSettingsPluginSettingsVisualGroup), AlertsVisualGroupSortIndex)
                        {
                            SecondActionInfo = new GroupActionInfo(this.AddAlertImpl)
                            {
                                Tooltip = loc.Provider.PanelSettingsPluginAddAlertTooltip,
                                ManualChangesApplyingType = ManualChangesApplyingType.MirrorToItems
                            },
                            CollapseBehaviour = SettingsGroupCollapseBehaviour.AlwaysExpanded
                        };

                        List<SettingItem> itemGroupSettings = new List<SettingItem>();
                        foreach (AlertData alert in r_plugin.TableAlertsData)
                        {
                            // Filter and search alerts are left out of the editable list and never
                            // get remove or duplicate actions.
                            if (alert.FilterAlert || alert.SearchAlert)
                                continue;

                            // Each alert's remove and duplicate actions carry the alert ID in Tag,
                            // which the Impl methods read back. Only duplication asks for
                            // confirmation.
                            itemGroupSettings.Add(new SettingItemAlert(alert.Name, alert)
                            {
                                VisualGroup = new SettingItemVisualGroup(loc._(alert.Name), 0, visualGroup)
                                {
                                    FirstActionInfo = new GroupActionInfo(this.RemoveAlertImpl)
                                    {
                                        Tag = alert.ID,
                                        IconType = IconType.Document,
                                        NeedActionConfirmation = false,
                                        Marker = r_plugin.ID,
                                        Tooltip = loc._(loc.Provider.PanelSettingsPluginRemoveAlertTooltip)
                                    },
                                    SecondActionInfo = new GroupActionInfo(this.DuplicateAlertImpl)
                                    {
                                        Tag = alert.ID,
                                        IconType = IconType.Copy,
                                        NeedActionConfirmation = true,
                                        ConfirmationText = loc._(loc.Provider.PanelSettingsPluginDuplicateAlertConfirmation),
                                        Marker = r_plugin.ID,
                                        Tooltip = loc._(loc.Provider.PanelSettingsPluginDuplicateAlertTooltip),
                                        ManualChangesApplyingType = ManualChangesApplyingType.MirrorToParents
                                    }
                                },
                                ValueChangingBehavior = SettingItemValueChangingBehavior.Hide
                            });
                        }

                        settings.Add(new SettingItemGroup(PluginSettingsPredefinedKeys.Alerts, itemGroupSettings)
                        {
                            VisualGroup = visualGroup,
                            AllowCreateEmptyGroup = true
                        });
                    }
                    catch (Exception exc)
                    {
                        Core.Instance.Loggers.Log(exc);
                    }

                    try
                    {
                        // Only the first filter alert is shown, under the default highlighting
                        // group.
                        var colorAlert = r_plugin.TableAlertsData.FirstOrDefault(alert => alert.FilterAlert);
                        if (colorAlert != null)
                        {
                            settings.Add(new SettingItemAlert(PluginSettingsPredefinedKeys.Alert, colorAlert)
                            {
                                VisualGroup = new SettingItemVisualGroup(loc._(loc.Provider.PluginSettingsMergerDefaultHighlightingAlertsVisualGroup)),
                                ValueChangingBehavior = SettingItemValueChangingBehavior.Hide
                            });
                        }
                    }
                    catch (Exception exc)
                    {
                        Core.Instance.Loggers.Log(exc);
                    }

                    return settings;
                }

                // Merges rather than replaces. Alerts in the Alerts group overwrite list entries
                // with the same ID and are appended when new, and alerts missing from the group
                // stay in the list.
                set
                {
                    var settingsHolder = new SettingsHolder(value);

                    if (settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.Alerts, out SettingItem item))
                    {
                        List<AlertData> alertsToAdd = r_plugin.TableAlertsData;
                        foreach (SettingItem alertdRaw in (List<SettingItem>)item.Value)
                        {
                            // For example, a list with IDs a and b and incoming b' and c gives a,
                            // b' and c.
                            int alertIndex = alertsToAdd.FindIndex(alert => alert.ID == alertdRaw.Value.Cast<AlertData>().ID);
                            if (alertIndex == -1)
                                alertsToAdd.Add(alertdRaw.Value.Cast<AlertData>());
                            else
                                alertsToAdd[alertIndex] = alertdRaw.Value.Cast<AlertData>();
                        }  
                        r_plugin.TableAlertsData = alertsToAdd;
                    }

                    // The incoming filter alert replaces the first filter alert in place, keeping
                    // its position.
                    if (settingsHolder.TryGetValue(PluginSettingsPredefinedKeys.Alert, out item))
                    {
                        AlertData alert = item.Value.Cast<AlertData>();
                        var allAlerts = r_plugin.TableAlertsData;
                        AlertData alertToRemove = allAlerts.First(a => a.FilterAlert);
                        int index = allAlerts.IndexOf(alertToRemove);
                        allAlerts[index] = alert;

                        r_plugin.TableAlertsData = allAlerts;
                    }
                }
            }

            /// <summary>
            /// The new alert starts disabled and non-expiring, with an expiry time one UTC day
            /// ahead and one repeat per minute at most once. Its name is the branding default plus
            /// the first free index.
            /// </summary>
            private string CreateNewAlert()
            {
                List<AlertData> alerts = r_plugin.TableAlertsData;
                int postFixIndex = this.GetPostFixIndex(Application.Instance.BrandingInformation.AlertSettingsDefaultName);

                var alertData = new AlertData
                {
                    Name = Application.Instance.BrandingInformation.AlertSettingsDefaultName + postFixIndex,
                    Enabled = false,
                    IsColoringAlert = false,
                    FilterAlert = false,
                    SearchAlert = false,
                    Expire = false,
                    ExpiryTime = Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(1),
                    RepeatAlertActions = true,
                    RepeatMaxCount = 1,
                    RepeatPeriodMinutes = 1
                };
                alerts.Add(alertData);
                r_plugin.TableAlertsData = alerts;

                return alertData.Name;
            }

            /// <summary>
            /// Copies the alert by round-tripping it through XML and gives the copy a new GUID.
            /// Returns the new name, or null when the ID is unknown or copying fails; failures are
            /// logged.
            /// </summary>
            private string DuplicateAlert(string alertId)
            {
                try
                {
                    List<AlertData> alertsToAdd = r_plugin.TableAlertsData;
                    AlertData alertToDuplicate = alertsToAdd.FirstOrDefault(a => a.ID == alertId);
                    if (alertToDuplicate == null)
                        return null;

                    System.Xml.Linq.XElement xmlAlert = new XElement(PluginSettingsPredefinedKeys.AlertsManagerAlertElement, alertToDuplicate.ToXElement());
                    var newAlertData = new AlertData();
                    newAlertData.FromXElement(xmlAlert, new DeserializationInfo(SettingItem.DesserrializationFabric));
                    newAlertData.ID = Guid.NewGuid().ToString();

                    string modifiedName = null;
                    // A name that already holds the clone postfix is cut just after its first
                    // occurrence; otherwise the postfix is appended. "A" becomes "A" + postfix,
                    // and "A" + postfix + "2" becomes "A" + postfix again.
                    int index = newAlertData.Name.IndexOf(PluginSettingsPredefinedKeys.DuplicateFormat_ClonePostfix);
                    if (index != -1)
                        modifiedName = newAlertData.Name.Substring(0, (index + PluginSettingsPredefinedKeys.DuplicateFormat_ClonePostfix.Length));
                    else
                        modifiedName = newAlertData.Name + PluginSettingsPredefinedKeys.DuplicateFormat_ClonePostfix;
                    newAlertData.Name = modifiedName;

                    // If the name is still taken among ordinary alerts, the first free number is
                    // appended.
                    var nameAlerts = alertsToAdd.Where(alert => !alert.FilterAlert && !alert.SearchAlert).Select(a => a.Name).ToList();
                    bool needChangeName = nameAlerts.Contains(newAlertData.Name);
                    if (needChangeName)
                        newAlertData.Name += this.GetPostFixIndex(newAlertData.Name).ToString();

                    alertsToAdd.Add(newAlertData);
                    r_plugin.TableAlertsData = alertsToAdd;

                    return newAlertData.Name;
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log($"Failed to duplicate alert. {e.Message}", LoggingLevel.Error);
                    return null;
                }
            }

            /// <summary>
            /// Marks the alert ToRemove instead of removing it from the list. Returns the name of
            /// the last alert whose name differs from the removed one, or null when there is none.
            /// </summary>
            protected string RemoveAlert(string alertId)
            {
                List<AlertData> alerts = r_plugin.TableAlertsData;
                AlertData alertToRemove = alerts.FirstOrDefault(a => a.ID == alertId);
                alertToRemove.ToRemove = true;
                r_plugin.TableAlertsData = alerts;

                return alerts.LastOrDefault(a => a.Name != alertToRemove.Name)?.Name;
            }

            /// <summary>
            /// Finds the smallest index from 1 up for which prefix + index is not the name of an
            /// ordinary alert. With "Alert1" and "Alert2" taken, prefix "Alert" gives 3.
            /// </summary>
            private int GetPostFixIndex(string prefix)
            {
                var existedAlertNames = r_plugin.TableAlertsData.Where(alert => !alert.FilterAlert && !alert.SearchAlert).Select(a => a.Name).ToList();
                int index = 1;
                while (true)
                {
                    if (existedAlertNames.Contains(prefix + index.ToString()))
                        index++;
                    else
                        break;
                }

                return index;
            }

            /// <summary>
            /// Group actions return the name of the affected alert; AddAlertImpl ignores its
            /// context.
            /// </summary>
            private string AddAlertImpl(object context)
            {
                return this.CreateNewAlert();
            }

            /// <summary>
            /// The context is the clicked GroupActionInfo, and its Tag is the alert ID set when the
            /// settings were built.
            /// </summary>
            private string DuplicateAlertImpl(object context)
            {
                return this.DuplicateAlert(((GroupActionInfo)context).Tag.ToString());
            }

            private string RemoveAlertImpl(object context)
            {
                return this.RemoveAlert(((GroupActionInfo)context).Tag.ToString());
            }
        }
        #endregion
    }
}
