/*
 * Routes application commands to handlers that open, focus and parent plugin windows, manage
 * workspaces and templates, run file dialogs, exports, sounds and backups, and close or restart
 * the application. ProcessApplicationCommand switches on the command type, casts the command to
 * its concrete class and calls the matching handler. Some commands are queued on the application
 * dispatcher, and the rest run on the calling thread. Handlers reach shared state only through
 * Application.Instance and Core.Instance, and many return results through a callback carried in
 * the command rather than a return value. Initialize must run after the windows manager exists and
 * before any OpenFile or SaveFile command, because those handlers use the dialogs it creates.
 */
using ServiceLayer;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using static TradingPlatform.PresentationLayer.Plugins.BrandingInformation;
using static TradingPlatform.PresentationLayer.Plugins.Notificator;
using Const = TradingPlatform.BusinessLayer.Utils.Const;

namespace TradingPlatform.PresentationLayer
{
    /// <summary>
    /// ProcessApplicationCommand hands each private handler a command cast with "as". A command
    /// whose object is not of the expected class therefore arrives as null, and several handlers
    /// check for that and return without doing anything.
    /// </summary>
    public class CommandsProcessor
    {
        /// <summary>
        /// These stay null until Initialize runs. The OpenFile and SaveFile handlers call Show on
        /// them directly, so a command of either kind that arrives earlier throws, and
        /// ProcessApplicationCommand logs the exception.
        /// </summary>
        private IOpenFileDialogNative openFileDialogNative;
        private ISaveFileDialogNative saveFileDialogNative;
        private readonly Dictionary<string, Symbol> symbolCache;

        public CommandsProcessor()
        {
            symbolCache = [];
        }

        /// <summary>
        /// Both dialogs come from the windows manager's native window factory, so this can only run
        /// once Application.Instance.WindowsManager is set up. Calling it again replaces both
        /// dialog objects.
        /// </summary>
        public void Initialize()
        {
            openFileDialogNative = Application.Instance.WindowsManager.nativeWindowFactory.CreateNativeOpenFileDialog();
            saveFileDialogNative = Application.Instance.WindowsManager.nativeWindowFactory.CreateNativeSaveFileDialog();
        }
        /// <summary>
        /// The catch below logs any exception thrown by the switch or by a handler that runs on
        /// this thread, so no exception reaches the caller. Handlers queued through
        /// Dispatcher.InvokeAsync return at once, and their work runs later through the dispatcher.
        /// </summary>
        public void ProcessApplicationCommand(ApplicationCommand command)
        {
            try
            {
                // When the command itself is null, reading CommandType throws
                // NullReferenceException, and the catch below logs it.
                switch (command.CommandType)
                {
                    case ApplicationCommandType.OpenPlugin:
                        // Opening a plugin is queued on the dispatcher and the returned task is
                        // discarded, so this method returns before the plugin exists. The same
                        // holds for LockWorkspace and RenameWorkspace below.
                        _ = Application.Instance.Dispatcher.InvokeAsync(() => { ProcessApplicationCommandOpenPlugin(command as ApplicationCommandOpenPlugin); return false; });
                        break;

                    case ApplicationCommandType.ActivatePlugin:
                        ProcessApplicationCommandActivatePlugin(command as ApplicationCommandActivatePlugin);
                        break;

                    case ApplicationCommandType.GetPluginByID:
                        ProcessApplicationCommandGetPluginByID(command as ApplicationCommandGetPluginByID);
                        break;

                    case ApplicationCommandType.SetParent:
                        ProcessApplicationCommandSetParent(command as ApplicationCommandSetParent);
                        break;

                    case ApplicationCommandType.SetFullScreenMode:
                        ProcessApplicationCommandSetFullScreenMode(command as ApplicationCommandSetFullScreenMode);
                        break;

                    case ApplicationCommandType.CreateWorkspace:
                        ProcessApplicationCommandCreateWorkspace(command as ApplicationCommandCreateWorkspace);
                        break;

                    case ApplicationCommandType.SetWorkspace:
                        ProcessApplicationCommandSetWorkspace(command as ApplicationCommandSetWorkspace);
                        break;

                    case ApplicationCommandType.RemoveWorkspace:
                        ProcessApplicationCommandRemoveWorkspace(command as ApplicationCommandRemoveWorkspace);
                        break;

                    case ApplicationCommandType.SaveAsWorkspace:
                        ProcessApplicationCommandSaveAsWorkspace(command as ApplicationCommandSaveAsWorkspace);
                        break;

                    case ApplicationCommandType.SaveWorkspace:
                        ProcessApplicationCommandSaveWorkspace(command as ApplicationCommandSaveWorkspace);
                        break;

                    case ApplicationCommandType.LockWorkspace:
                        _ = Application.Instance.Dispatcher.InvokeAsync(() => { ProcessApplicationCommandLockWorkspace(command as ApplicationCommandLockWorkspace); return false; });
                        break;

                    case ApplicationCommandType.RenameWorkspace:
                        _ = Application.Instance.Dispatcher.InvokeAsync(() => { ProcessApplicationCommandRenameWorkspace(command as ApplicationCommandRenameWorkspace); return false; });
                        break;

                    case ApplicationCommandType.ToggleTradingStatus:
                        ProcessApplicationCommandToggleTradingStatus(command as ApplicationCommandToggleTradingStatus);
                        break;

                    case ApplicationCommandType.LockApplication:
                        ProcessApplicationCommandLockApplication(command as ApplicationCommandLockApplication);
                        break;

                    case ApplicationCommandType.SelectPlugins:
                        ProcessApplicationCommandSelectPlugins(command as ApplicationCommandSelectPlugins);
                        break;

                    case ApplicationCommandType.PlaySound:
                        ProcessApplicationCommandPlaySound(command as ApplicationCommandPlaySound);
                        break;

                    case ApplicationCommandType.OpenFile:
                        ProcessApplicationCommandOpenFile(command as ApplicationCommandOpenFile);
                        break;

                    case ApplicationCommandType.ExitApplication:
                        ProcessApplicationCommandExitApplication(command as ApplicationCommandExitApplication);
                        break;

                    case ApplicationCommandType.CloseControlCenter:
                        ProcessApplicationCommandCloseControlCenter(command as ApplicationCommandCloseControlCenter);
                        break;

                    case ApplicationCommandType.CorrectPosition:
                        ProcessApplicationCommandCorrectPosition(command as ApplicationCommandCorrectPosition);
                        break;

                    case ApplicationCommandType.Export:
                        ProcessApplicationCommandExport(command as ApplicationCommandExport);
                        break;

                    case ApplicationCommandType.GetExporters:
                        ProcessApplicationCommandGetExporters(command as ApplicationCommandGetExporters);
                        break;

                    case ApplicationCommandType.GetSettingsFromTemplate:
                        ProcessApplicationCommandGetSettingsFromTemplate(command as ApplicationCommandGetSettingsFromTemplate);
                        break;

                    case ApplicationCommandType.GetSettingsFromIndicatorsTemplate:
                        ProcessApplicationCommandGetSettingsFromIndicatorsTemplate(command as ApplicationCommandGetSettingsFromIndicatorsTemplate);
                        break;

                    // The GetAllowedTemplates command type is served by the handler for
                    // ApplicationCommandGetTemplatesForPlugin. The cast only yields an object when
                    // the command was created as that class.
                    case ApplicationCommandType.GetAllowedTemplates:
                        ProcessApplicationCommandGetTemplatesForPlugin(command as ApplicationCommandGetTemplatesForPlugin);
                        break;

                    case ApplicationCommandType.GetIndicatorsTemplates:
                        ProcessApplicationCommandGetAllowedIndicatorsTemplates(command as ApplicationCommandGetAllowedIndicatorsTemplates);
                        break;

                    case ApplicationCommandType.SaveFile:
                        ProcessApplicationCommandSaveFile(command as ApplicationCommandSaveFile);
                        break;

                    case ApplicationCommandType.BackupSettings:
                        ProcessApplicationCommandBackupSettings(command as ApplicationCommandBackupSettings);
                        break;

                    case ApplicationCommandType.RecoverSettings:
                        ProcessApplicationCommandRecoverSettings(command as ApplicationCommandRecoverSettings);
                        break;

                    case ApplicationCommandType.SaveTemplate:
                        ProcessApplicationCommandSaveTemplate(command as ApplicationCommandSaveTemplate);
                        break;

                    case ApplicationCommandType.SaveAsDefault:
                        ProcessApplicationCommandSaveAsDefault(command as ApplicationCommandSaveAsDefault);
                        break;

                    case ApplicationCommandType.SaveIndicatorsTemplate:
                        ProcessApplicationCommandSaveIndicatorsTemplate(command as ApplicationCommandSaveIndicatorsTemplate);
                        break;

                    case ApplicationCommandType.RenameIndicatorsTemplate:
                        ProcessApplicationCommandRenameIndicatorsTemplate(command as ApplicationCommandRenameIndicatorsTemplate);
                        break;

                    case ApplicationCommandType.DeleteIndicatorsTemplate:
                        ProcessApplicationCommandDeleteIndicatorsTemplate(command as ApplicationCommandDeleteIndicatorsTemplate);
                        break;

                    case ApplicationCommandType.SetLastSelectedAccount:
                        ProcessApplicationCommandSetLastSelectedAccount(command as ApplicationCommandSetLastSelectedAccount);
                        break;

                    case ApplicationCommandType.MakeScreenshot:
                        ProcessApplicationCommandMakeScreenshot(command as ApplicationCommandMakeScreenshot);
                        break;

                    case ApplicationCommandType.GetTemplates:
                        // The command class and handler names are spelled "Temeplates" and must
                        // match exactly when this code is changed.
                        ProcessApplicationCommandGetTemeplates(command as ApplicationCommandGetTemeplates);
                        break;

                    case ApplicationCommandType.GetPlugins:
                        ProcessApplicationCommandGetPlugins(command as ApplicationCommandGetPlugins);
                        break;

                    // An enum value with no case lands here. The exception thrown is caught just
                    // below and only logged.
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
            catch (Exception ex)
            {
                // The exception's Source is passed as the second argument, where most handlers
                // pass no extra text.
                Core.Instance.Loggers.Log(ex, ex.Source);
            }
        }

        /// <summary>
        /// Builds the list from a snapshot of Application.Instance.Plugins, taken with ToArray, so
        /// changes to the collection during the loop do not affect it. For example, with three
        /// plugins of which one is hidden by branding and ManualCreationOnly false, the callback
        /// receives the other two. An empty result still invokes the callback with an empty array.
        /// </summary>
        private void ProcessApplicationCommandGetPlugins(ApplicationCommandGetPlugins e)
        {
            try
            {
                var allPlugins = Application.Instance.Plugins.ToArray();

                var plugins = new List<IPluginInfoBase>();
                foreach (var pluginInfo in allPlugins)
                {
                    // With ManualCreationOnly set, the only plugins kept are those whose
                    // CustomProperties contain the MANUALLY_CREATED key, whatever its value.
                    if (e.ManualCreationOnly && !pluginInfo.CustomProperties.ContainsKey(Const.MANUALLY_CREATED))
                        continue;
                    // The branding check looks the plugin name up as an Indicator item. Names that
                    // branding hides are left out even when they pass the filter above.
                    if (!Application.Instance.BrandingInformation.IsItemHidden(BrandingObjectType.Indicator, pluginInfo.Name))
                        plugins.Add(pluginInfo);
                }
                e.CommandCallback?.Invoke(plugins.ToArray());
            }
            catch (Exception ex)
            { Core.Instance.Loggers.Log(ex); }
        }
        /// <summary>
        /// The templates are copied to an array before the callback runs, so the receiver does not
        /// hold the manager's live collection.
        /// </summary>
        private void ProcessApplicationCommandGetTemeplates(ApplicationCommandGetTemeplates e)
        {
            try
            {
                var templates = Application.Instance.TemplatesManager.Templates.ToArray();
                e.CommandCallback?.Invoke(templates);
            }
            catch (Exception ex)
            { Core.Instance.Loggers.Log(ex); }
        }

        /// <summary>
        /// A command without a window does nothing. Otherwise, the screenshot and the confirmation
        /// notification both run through the dispatcher, with the notification shown after the
        /// clipboard call returns.
        /// </summary>
        private void ProcessApplicationCommandMakeScreenshot(ApplicationCommandMakeScreenshot e)
        {
            if (e.Window is null)
                return;
            _ = Application.Instance.Dispatcher.InvokeAsync(() =>
            {
                (Application.Instance.WindowsManager.nativeWindowFactory as IMakeScreenshot)
                    .SaveScreentshotToClipboard(e.Window);
                Application.Instance.Notifications.ShowNotification(strings.copied, strings.screen_copied, LoggingLevel.System);
                return true;
            });
        }
        /// <summary>
        /// Delegates to the windows manager, which decides whether the plugin's window needs moving
        /// onto the active screen.
        /// </summary>
        private void ProcessApplicationCommandCorrectPosition(ApplicationCommandCorrectPosition e)
        {
            Application.Instance.WindowsManager.DragWindowToActiveScreenIfNeed(e.Plugin);
        }
        private void ProcessApplicationCommandExitApplication(ApplicationCommandExitApplication e)
        {
            Application.Instance.Close();
        }
        /// <summary>
        /// This has two paths. With no control center, it optionally starts the named process and
        /// then exits the whole application through a new ExitApplication command. With a control
        /// center, it closes the control center's window and restarts afterwards if the command
        /// asks for that.
        /// </summary>
        private void ProcessApplicationCommandCloseControlCenter(ApplicationCommandCloseControlCenter e)
        {
            if (Application.Instance.ControlCenter is null)
            {
                // The external process starts only when both the name and the folder are
                // non-empty. The exit command is sent in either case.
                if (!string.IsNullOrEmpty(e.ProcessName) && !string.IsNullOrEmpty(e.ProcessFolder))
                {
                    ProcessStartInfo processStartInfo = new()
                    {
                        FileName = e.ProcessName,
                        WorkingDirectory = e.ProcessFolder,
                        UseShellExecute = true
                    };
                    _ = Process.Start(processStartInfo);
                }
                // The exit goes through SendCommand rather than calling Close directly, so it
                // passes through the normal command path.
                Application.Instance.SendCommand(new ApplicationCommandExitApplication());
                return;
            }
            // The flag is set before the window is closed, so it is already in effect while the
            // close runs. When CloseWithoutConfirmation is false the flag is left as it was, not
            // reset.
            if (e.CloseWithoutConfirmation)
                Application.Instance.AllowCloseApplicationWithoutConfirmation = true;
            Application.Instance.ControlCenter.Window?.Close();
            // A restart starts the process named in the command. Without both a name and a folder
            // it falls back to Norvitra.exe under EXECUTING_FOLDER, and only that fallback catches
            // and logs a start failure.
            if (e.RestartAfterClose)
            {
                if (!string.IsNullOrEmpty(e.ProcessName) && !string.IsNullOrEmpty(e.ProcessFolder))
                {
                    ProcessStartInfo processStartInfo = new()
                    {
                        FileName = e.ProcessName,
                        WorkingDirectory = e.ProcessFolder,
                        UseShellExecute = true
                    };
                    _ = Process.Start(processStartInfo);
                }
                else
                {
                    try
                    {
                        var dir = Path.GetFullPath(Path.Combine(Const.EXECUTING_FOLDER, "Norvitra"));
                        ProcessStartInfo processStartInfo = new()
                        {
                            FileName = Path.Combine(dir, "Norvitra.exe"),
                            WorkingDirectory = dir,
                            UseShellExecute = true
                        };
                        _ = Process.Start(processStartInfo);
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                }
            }
        }

        /// <summary>
        /// An empty or null BaseWorkspacePath creates a workspace from the name alone. A base path
        /// creates the workspace from that path and applies the current theme to it, and the
        /// null-conditional call skips the theme step when AddWorkspace returns null. The saving
        /// timer starts in both cases.
        /// </summary>
        private void ProcessApplicationCommandCreateWorkspace(ApplicationCommandCreateWorkspace e)
        {
            if (e is null)
                return;
            if (string.IsNullOrEmpty(e.BaseWorkspacePath))
                Application.Instance.AddWorkspace(e.Name);
            else
                Application.Instance.AddWorkspace(e.BaseWorkspacePath, e.Name)?.OnThemeChanged();
            Application.Instance.RunSavingTimer();
        }
        /// <summary>
        /// Selection is by Id. An unknown Id or a workspace that is already active changes nothing,
        /// and the saving timer starts only when the active workspace actually changes.
        /// </summary>
        private void ProcessApplicationCommandSetWorkspace(ApplicationCommandSetWorkspace e)
        {
            if (e is null)
                return;
            var workspace = Application.Instance.Workspaces.FirstOrDefault(w => w.Id == e.WorkspaceId);
            if (workspace is null)
                return;
            if (Application.Instance.ActiveWorkspace != workspace)
            {
                Application.Instance.ActiveWorkspace = workspace;
                Application.Instance.RunSavingTimer();
            }
        }
        /// <summary>
        /// The workspace is found before anything is queued, so an unknown Id returns at once. The
        /// lock check and the confirmation dialog then run through the dispatcher.
        /// </summary>
        private void ProcessApplicationCommandRemoveWorkspace(ApplicationCommandRemoveWorkspace e)
        {
            if (e is null)
                return;
            var workspace = Application.Instance.Workspaces.FirstOrDefault(w => w.Id == e.WorkspaceId);
            if (workspace is null)
                return;
            _ = Application.Instance.Dispatcher.InvokeAsync(() =>
            {
                // A locked workspace is never removed: the user only sees a notification and no
                // dialog opens.
                if (workspace.Locked)
                    Application.Instance.Notifications.ShowNotification(strings.Lock, strings.the_workspace_is_locked,
                        Application.Instance.ActiveWorkspace.Locked ? strings.already_locked : strings.already_unlocked);
                else
                    _ = Application.Instance.CreatePlugin(
                        "MessageBoxServiceLayer",
                        new MessageBoxParameters()
                        {
                            Message = string.Format(loc._("message_box_workspace_delete_conformation_text"), workspace.Name),
                            Buttons = MessageBoxButton.YesNo,
                            Callback = result =>
                            {
                                // Any answer other than Yes, including closing the dialog, leaves
                                // the workspace in place. The removal uses the Id captured from
                                // the command rather than the workspace object found earlier.
                                if (result != MessageBoxResult.Yes)
                                    return;
                                Application.Instance.RemoveWorkspace(e.WorkspaceId);
                                Application.Instance.RunSavingTimer();
                            }
                        });
                return false;
            });
        }
        /// <summary>
        /// This runs in two steps. It first opens the rename plugin with a Renamable prefilled from
        /// the active workspace. When the user confirms, the callback saves a copy of the active
        /// workspace under the new name, loads that copy as a new workspace and makes it active.
        /// </summary>
        private void ProcessApplicationCommandSaveAsWorkspace(ApplicationCommandSaveAsWorkspace e)
        {
            if (e is null)
                return;
            // The lambda parameter e shadows the command parameter, so inside the callback e is
            // the confirmed IRenamable. A null confirmation does nothing.
            Action<IRenamable> callback = e =>
            {
                if (e is null)
                    return;
                // Invoke is used here rather than InvokeAsync, so the callback waits until the
                // save and load have finished on the dispatcher.
                Application.Instance.Dispatcher.Invoke(() =>
                  {
                      try
                      {
                          var newPage = Application.Instance.ActiveWorkspace.SaveAs(FilesHelper.PathWorkspacesFolder, e.Name);
                          // An empty result from SaveAs means nothing was written, and no
                          // workspace is added in that case.
                          if (string.IsNullOrEmpty(newPage))
                              return;
                          var workspace = Application.Instance.WindowsManager.AddWorkspace(e.Name, false, WorkspaceState.NotInitialized);
                          // The new workspace is created as NotInitialized and is flagged to
                          // reinitialize IDs before Load reads the copied file.
                          workspace.NeedReinitializeID = true;
                          workspace.Load(newPage);
                          workspace?.OnThemeChanged();
                          Application.Instance.ActiveWorkspace = workspace;
                          Application.Instance.RunSavingTimer();
                      }
                      catch (Exception ex)
                      {
                          Core.Instance.Loggers.Log(ex, strings.renaming_workspace_error);
                      }
                  });
            };
            // ExcludeNames holds every current workspace name, including the active one's. An
            // empty name or characters forbidden by the file system are not allowed, since the
            // name becomes a saved workspace name under the workspaces folder.
            Renamable renamable = new()
            {
                Name = Application.Instance.ActiveWorkspace.Name,
                ExcludeNames = [.. Application.Instance.Workspaces.Select(w => w.Name)],
                AllowEmptyName = false,
                AllowFileSystemForbiddenSymbols = false
            };
            _ = Application.Instance.Dispatcher.InvokeAsync(() =>
              {
                  _ = Application.Instance.CreatePlugin("RenameServiceLayer", new PluginParameters(
                                     BusinessLayer.Utils.Const.DEFAULT_PARAMETER, renamable).
                                     Add(BusinessLayer.Utils.Const.CONFIRM_CALLBACK, callback));
                  return false;
              });
        }
        /// <summary>
        /// The "saved" trace log after the try runs even when Save throws. In that case only the
        /// success notification is skipped, and the exception is logged.
        /// </summary>
        private void ProcessApplicationCommandSaveWorkspace(ApplicationCommandSaveWorkspace e)
        {
            BusinessLayer.Core.Instance.Loggers.Log(strings.saving_the_workspace, LoggingLevel.Trading);
            try
            {
                Application.Instance.Save();
                Application.Instance.Notifications.ShowNotification(strings.workspace_saved, strings.workspace_saved_as, LoggingLevel.System);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            Core.Instance.Loggers.Log(strings.workspace_saved, LoggingLevel.Trading);
        }
        /// <summary>
        /// Toggles the active workspace's lock flag and then reports the new state. The text key
        /// and the third notification argument are both chosen from the value after the toggle.
        /// ActiveWorkspace is used without a null check.
        /// </summary>
        private void ProcessApplicationCommandLockWorkspace(ApplicationCommandLockWorkspace e)
        {
            if (e is null)
                return;
            Application.Instance.ActiveWorkspace.Locked = !Application.Instance.ActiveWorkspace.Locked;
            Application.Instance.Notifications.ShowNotification(strings.Lock,
                Application.Instance.ActiveWorkspace.Locked ? loc.key("workspace_is_locked") : loc.key("workspace_is_unlocked"),
                Application.Instance.ActiveWorkspace.Locked ? strings.already_locked : strings.already_unlocked);
        }
        /// <summary>
        /// Any status other than Demo becomes Demo, and Demo becomes Normal. For example, Normal
        /// turns into Demo and Demo turns into Normal. The notification then picks its text from
        /// the new status.
        /// </summary>
        private void ProcessApplicationCommandToggleTradingStatus(ApplicationCommandToggleTradingStatus e)
        {
            if (e is null)
                return;
            Core.Instance.TradingStatus = Core.Instance.TradingStatus == TradingStatus.Demo
                                          ? TradingStatus.Normal : TradingStatus.Demo;
            Application.Instance.Notifications.ShowNotification(strings.trading, Core.Instance.TradingStatus == TradingStatus.Demo
                                   ? BusinessLayer.loc._("workspace_is_unlocked", null, strings.already_locked)
                                   : BusinessLayer.loc._("workspace_is_locked", null, strings.already_locked),
                                           Core.Instance.TradingStatus == TradingStatus.Demo ? strings.already_unlocked
                                           : strings.already_locked);
        }

        /// <summary>
        /// Locking needs a PIN. When ApplicationLockPIN is null or empty, the user gets an OK-only
        /// message box and the application stays unlocked.
        /// </summary>
        private void ProcessApplicationCommandLockApplication(ApplicationCommandLockApplication e)
        {
            if (e is null)
                return;
            if (string.IsNullOrEmpty(Application.Instance.SettingsManager.ApplicationLockPIN))
            {
                Application.Instance.ShowMessageBox(new MessageBoxParameters()
                {
                    Message = BusinessLayer.loc._("you_need_to_set_application_loc_pin", null, BusinessLayer.loc.key("already_locked")),
                    Buttons = MessageBoxButton.OK
                });
                return;
            }
            Application.Instance.LockApplication();
        }
        /// <summary>
        /// A locked active workspace cannot be renamed, and the user gets a notification instead.
        /// Otherwise, this calls the open-plugin handler directly rather than through a new
        /// command, and passes the active workspace itself as the default parameter.
        /// </summary>
        private void ProcessApplicationCommandRenameWorkspace(ApplicationCommandRenameWorkspace e)
        {
            if (e is null)
                return;
            if (Application.Instance.ActiveWorkspace.Locked)
            {
                Application.Instance.Notifications.ShowNotification(strings.Lock, strings.the_workspace_is_locked, strings.already_locked);
                return;
            }
            ProcessApplicationCommandOpenPlugin(new ApplicationCommandOpenPlugin
            {
                Name = "RenameServiceLayer",
                Parameters = new PluginParameters(Const.DEFAULT_PARAMETER, Application.Instance.ActiveWorkspace)
            });
        }
        /// <summary>
        /// The native parent is changed first, and then the plugin's ChildMode and ParentPlugin are
        /// set to match. A null parent detaches the plugin, and any other parent makes it a child
        /// of that plugin.
        /// </summary>
        private void ProcessApplicationCommandSetParent(ApplicationCommandSetParent e)
        {
            if (e is null)
                return;
            Application.Instance.WindowsManager.nativeWindowFactory.SetParent(e.Plugin, e.Parent);
            if (e.Parent is null)
            {
                e.Plugin.ChildMode = false;
                e.Plugin.ParentPlugin = null;
            }
            else
            {
                e.Plugin.ChildMode = true;
                e.Plugin.ParentPlugin = e.Parent;
            }
        }
        private void ProcessApplicationCommandSetFullScreenMode(ApplicationCommandSetFullScreenMode e)
        {
            if (e is null)
                return;
            Application.Instance.WindowsManager.nativeWindowFactory.SetFullScreenMode(e.Plugin, e.Fullscreen);
        }

        /// <summary>
        /// The search has three cases. With a caller, it looks in the workspace that contains the
        /// caller, falling back to the active workspace. Only if neither exists does it scan every
        /// workspace for the first match. Without a caller, it looks only in the active workspace.
        /// When nothing matches, the callback receives null.
        /// </summary>
        private void ProcessApplicationCommandGetPluginByID(ApplicationCommandGetPluginByID e)
        {
            if (e is null)
                return;
            IPlugin plugin = null;
            if (e.CallerPlugin != null)
            {
                // This starts as the active workspace and is replaced by the first workspace whose
                // plugins contain the caller. It can only stay null when there is no active
                // workspace and the caller is found nowhere.
                Workspace workspaceWithCaller = Application.Instance.WindowsManager.ActiveWorkspace;

                foreach (Workspace workspace in Application.Instance.WindowsManager.Workspaces)
                {
                    if (workspace.Plugins.Contains(e.CallerPlugin))
                    {
                        workspaceWithCaller = workspace;
                        break;
                    }
                }

                if (workspaceWithCaller != null)
                    plugin = workspaceWithCaller?.Plugins.FirstOrDefault(p => p.ID == e.ID);
                else
                    foreach (Workspace workspace in Application.Instance.WindowsManager.Workspaces)
                    {
                        plugin = workspace.Plugins.FirstOrDefault(p => p.ID == e.ID);
                        if (plugin != null) break;
                    }
            }
            else if (Application.Instance.WindowsManager.ActiveWorkspace != null)
                plugin = Application.Instance.WindowsManager.ActiveWorkspace.Plugins.FirstOrDefault(p => p.ID == e.ID);
            e.CommandCallback?.Invoke(plugin);
        }
        /// <summary>
        /// Checks run in a fixed order, and each match returns. The order is: live chat and RSS
        /// special cases, the locked-workspace block, the template default, focusing a window with
        /// the same marker, reusing an existing plugin, and finally creating a new plugin. Moving a
        /// check changes which one wins; for example, a template on a locked workspace is refused
        /// before it can be applied.
        /// </summary>
        private void ProcessApplicationCommandOpenPlugin(ApplicationCommandOpenPlugin e)
        {
            if (e is null)
                return;
            // Live chat with a context menu parameter or a telegram or vk link is shown as a
            // context menu built from the parameters, and RSS as a combo box. Both return before
            // the lock and template checks.
            if (e.Name == BusinessLayer.BrandingTarget.LIVE_CHAT_PLUGIN_NAME
                && (e.Parameters?.GetParam(Const.DEFAULT_PARAMETER) is NativeContextMenu
                    || Application.Instance.BrandingInformation.LiveChatUrl.Contains(strings.telegram)
                    || Application.Instance.BrandingInformation.LiveChatUrl.Contains(strings.vk)))
            {
                _ = Application.Instance.Dispatcher.InvokeAsync(() => { ProcessPluginSetupCommand(e.Parameters); return false; });
                return;
            }
            if (e.Name == BusinessLayer.BrandingTarget.RSS_PLUGIN_NAME)
            {
                _ = Application.Instance.Dispatcher.InvokeAsync(() => { ProcessApplicationCommandOpenPluginModalFirst(e); return false; });
                return;
            }
            // This branch takes a live chat command that the first check let through, a plain web
            // link without a context menu parameter, and opens it in the external browser.
            if (e.Name == BusinessLayer.BrandingTarget.LIVE_CHAT_PLUGIN_NAME
                && !Application.Instance.BrandingInformation.LiveChatUrl.Contains(strings.telegram)
                && !Application.Instance.BrandingInformation.LiveChatUrl.Contains(strings.vk))
            {
                _ = Application.Instance.Dispatcher.InvokeAsync(() =>
                {
                    Application.Instance.Environment.OpenInExternalBrowser(Application.Instance.BrandingInformation.LiveChatUrl);
                    return false;
                });
                return;
            }

            // On a locked workspace, plugins whose window type is Plugin and any template opening
            // are refused. Names with no registered plugin info, and other plugin types, still
            // pass.
            if (Application.Instance.ActiveWorkspace != null && Application.Instance.ActiveWorkspace.Locked)
            {
                var info = Application.Instance.Plugins.FirstOrDefault(p => p.Name == e.Name);
                if (info?.WindowParameters.PluginType == PluginType.Plugin
                    || (e.Parameters?.GetParam(BusinessLayer.Utils.Const.INITIAL_PARAMETER) is TemplateInfo))
                {
                    Application.Instance.Notifications.ShowNotification(strings.Lock, strings.the_workspace_is_locked, strings.already_locked);
                    return;
                }
            }

            // A TemplateInfo passed as the initial parameter makes the template manager apply it
            // as the default instead of creating a plugin window.
            if (e.Parameters?.GetParam(BusinessLayer.Utils.Const.INITIAL_PARAMETER) is TemplateInfo template)
            {
                Application.Instance.Dispatcher.InvokeAsync(() => { Application.Instance.TemplatesManager.Default(template); return false; });
                return;
            }
            // With a marker, a plugin that has the same name and the same marker gets its window
            // focused instead of a new instance being created. The loop returns right after
            // queuing, so the index captured by the lambda is the matching one. The lambda reads
            // the list again when it runs.
            if (!string.IsNullOrEmpty(e.Marker))
            {
                for (var i = 0; i < Application.Instance.WindowsManager.Plugins.Count; i++)
                    if (Application.Instance.WindowsManager.Plugins[i].PluginInfo.Name == e.Name
                        && Application.Instance.WindowsManager.Plugins[i].Marker == e.Marker)
                    {
                        Application.Instance.Dispatcher.InvokeAsync(() =>
                        {
                            Application.Instance.WindowsManager.Plugins[i].Window.Focus();
                            return false;
                        });
                        return;
                    }
            }

            // UseExisting only looks in the active workspace and takes the first plugin with that
            // name. That plugin is brought forward and given the new parameters instead of a new
            // one being created.
            if (e.UseExisting)
                if (Application.Instance.WindowsManager.ActiveWorkspace.Plugins.FirstOrDefault(p => p.PluginInfo.Name == e.Name) is Plugin plugin)
                {
                    Normalize(plugin);
                    plugin.Populate(e.Parameters);
                    return;
                }
            // A new plugin gets the marker only when creation returned an instance, so a later
            // command with the same marker finds this window.
            var newPlugin = Application.Instance.CreatePlugin(e.Name, e.Parameters, e.CommandCallback, e.CreatePluginInitialInfo, owner: e.Owner);
            if (newPlugin != null && !string.IsNullOrEmpty(e.Marker))
                newPlugin.Marker = e.Marker;
        }
        /// <summary>
        /// Shows a combo box only when the default parameter is a list of ComboItem and both the
        /// location Point and the workspace Size are present. If any one is missing, it returns
        /// silently. When the combo box's action fires, the command's callback is invoked with
        /// null.
        /// </summary>
        private void ProcessApplicationCommandOpenPluginModalFirst(ApplicationCommandOpenPlugin e)
        {
            var instruments = e.Parameters?.GetParam(Const.DEFAULT_PARAMETER) as IList<ComboItem>;
            if (instruments == null)
                return;
            if (e.Parameters?.GetParam(Const.LOCATION) is not Point location)
                return;
            if (e.Parameters?.GetParam(Const.CURRENT_WORKSPACE_SIZE) is not Size workspaceSize)
                return;
            Application.Instance.WindowsManager.nativeWindowFactory.DisplayComboBox(instruments, location, workspaceSize, () =>
            {
                e.CommandCallback.Invoke(null);
            });
        }
        /// <summary>
        /// Takes the context menu from the default parameter, and anything else returns silently.
        /// Separators are tidied before the menu is displayed.
        /// </summary>
        private static void ProcessPluginSetupCommand(PluginParameters parameters)
        {
            if (parameters?.GetParam(Const.DEFAULT_PARAMETER) is not NativeContextMenu menu)
                return;
            NativeContextMenu.CheckExcessSeparator(menu.Items);
            Application.Instance.WindowsManager.nativeWindowFactory.DisplayContextMenu(menu);
        }

        /// <summary>
        /// A locked active workspace blocks the selection. Otherwise, it offers the active
        /// workspace's plugins that are not children and whose binding behaviour is Show. The
        /// native SelectPlugins call builds the menu, and the select plugin opens only when that
        /// menu has at least one entry.
        /// </summary>
        private void ProcessApplicationCommandSelectPlugins(ApplicationCommandSelectPlugins e)
        {
            var workspaceFound = Application.Instance.Workspaces.FirstOrDefault(e => e.IsActive);
            if (workspaceFound != null && workspaceFound.Locked)
            {
                Application.Instance.Notifications.ShowNotification(strings.Lock, strings.the_workspace_is_locked, strings.already_locked);
                return;
            }

            List<IPlugin> plugins = [];
            for (var i = 0; i < Application.Instance.WindowsManager.ActiveWorkspace.Plugins.Length; i++)
                if (Application.Instance.WindowsManager.ActiveWorkspace.Plugins[i].PluginInfo.WindowParameters.BindingBehaviour
                    == BindingBehaviour.Show && !Application.Instance.WindowsManager.ActiveWorkspace.Plugins[i].ChildMode)
                    plugins.Add(Application.Instance.WindowsManager.ActiveWorkspace.Plugins[i]);
            var menu = Application.Instance.WindowsManager.nativeWindowFactory.SelectPlugins(plugins, e.Initiator);
            if (menu != null && menu.Count > 0)
            {
                // The select plugin opens with initial bounds of 100 by 100 at x = 100 and y =
                // -3000.
                CreatePluginInitialInfo info = new() { Bounds = new Rectangle(100, -3000, 100, 100) };
                ProcessApplicationCommandOpenPlugin(new ApplicationCommandOpenPlugin
                {
                    Name = "SelectServiceLayer",
                    CreatePluginInitialInfo = info,
                    Parameters = new PluginParameters(Const.DEFAULT_PARAMETER, menu)
                });
            }
        }
        /// <summary>
        /// The sound name takes priority over the path. When both are null or empty, nothing plays.
        /// </summary>
        private void ProcessApplicationCommandPlaySound(ApplicationCommandPlaySound e)
        {
            if (!string.IsNullOrEmpty(e.SoundName))
                Application.Instance.SoundManager.PlaySound(e.SoundName);
            else if (!string.IsNullOrEmpty(e.SoundPath))
                Application.Instance.SoundManager.PlaySound(e.SoundPath);
        }
        /// <summary>
        /// The dialog result goes straight to the command's callBack.
        /// </summary>
        private void ProcessApplicationCommandOpenFile(ApplicationCommandOpenFile e)
        {
            e.callBack(openFileDialogNative.Show(e.Filter, e.extensions, e.FileName, e.InitialDirectory));
        }
        /// <summary>
        /// The path produced by the export is handed to the callback unchanged.
        /// </summary>
        private void ProcessApplicationCommandExport(ApplicationCommandExport e)
        {
            Application.Instance.ExporterManager.Export(e.ExporterName, e.exporterParams, out string path);
            e?.Callback(path);
        }

        private void ProcessApplicationCommandGetExporters(ApplicationCommandGetExporters e)
        {
            e?.Callback(Application.Instance.ExporterManager.GetAllExporters());
        }

        private void ProcessApplicationCommandGetSettingsFromTemplate(ApplicationCommandGetSettingsFromTemplate e)
        {
            e?.Callback(Application.Instance.TemplatesManager.GetSettingTemplate(e.TemplateName, e.PluginName));
        }
        private void ProcessApplicationCommandGetSettingsFromIndicatorsTemplate(ApplicationCommandGetSettingsFromIndicatorsTemplate e)
        {
            e?.Callback(Application.Instance.IndicatorsTemplatesManager.ReadTemplate(e.TemplateName));
        }
        private void ProcessApplicationCommandGetTemplatesForPlugin(ApplicationCommandGetTemplatesForPlugin e)
        {
            e?.Callback(Application.Instance.TemplatesManager.GetTemplatesForPlugin(e.PluginName));
        }
        private void ProcessApplicationCommandGetAllowedIndicatorsTemplates(ApplicationCommandGetAllowedIndicatorsTemplates e)
        {
            e?.Callback(Application.Instance.IndicatorsTemplatesManager.Templates);
        }
        private void ProcessApplicationCommandSaveFile(ApplicationCommandSaveFile e)
        {
            e.Callback(saveFileDialogNative.Show(e.Filter, e.FileName));
        }
        /// <summary>
        /// The application is saved first, so the backup contains the current settings. The backup
        /// task is not awaited, so this returns before the archive is written, and the task's
        /// outcome is not observed here.
        /// </summary>
        private void ProcessApplicationCommandBackupSettings(ApplicationCommandBackupSettings e)
        {
            Application.Instance.Save();
            _ = Application.Instance.SettingsManager.FilesManager.CreateBackupAsync(e.FilePath, e.IsBackupHistoricalSymbolsCache);
        }
        /// <summary>
        /// After the archive is restored, CloseWithoutSave is set, so closing the application skips
        /// saving the in-memory settings.
        /// </summary>
        private void ProcessApplicationCommandRecoverSettings(ApplicationCommandRecoverSettings e)
        {
            Application.Instance.SettingsManager.FilesManager.RestoreBackup(e.ArchivePath);
            Application.Instance.CloseWithoutSave = true;
        }
        private void ProcessApplicationCommandSaveTemplate(ApplicationCommandSaveTemplate e)
        {
            Application.Instance.TemplatesManager.Save(e.Panels, e.WithAdvancedSettings,
                e.ProposedName);
        }
        private void ProcessApplicationCommandSaveAsDefault(ApplicationCommandSaveAsDefault e)
        {
            Application.Instance.TemplatesManager.SaveAs(e.Panel);
        }
        private void ProcessApplicationCommandSaveIndicatorsTemplate(ApplicationCommandSaveIndicatorsTemplate e)
        {
            Application.Instance.IndicatorsTemplatesManager.AddNewTemplate(e.IndicatorsSettings, e.ProposedName);
        }
        private void ProcessApplicationCommandRenameIndicatorsTemplate(ApplicationCommandRenameIndicatorsTemplate e)
        {
            Application.Instance.IndicatorsTemplatesManager.RenameTemplate(e.IndicatorsTemplateName);
        }
        private void ProcessApplicationCommandDeleteIndicatorsTemplate(ApplicationCommandDeleteIndicatorsTemplate e)
        {
            Application.Instance.IndicatorsTemplatesManager.RemoveTemplate(e.IndicatorsTemplateName);
        }
        private void ProcessApplicationCommandSetLastSelectedAccount(ApplicationCommandSetLastSelectedAccount e)
        {
            Application.Instance.LastSelectedAccount = e.Account;
        }
        /// <summary>
        /// When the plugin is a child of the IndicatorsServiceLayer plugin, the parent is given the
        /// child as its default parameter and is brought forward instead of the child. The window
        /// restore and focus run through the dispatcher. The catch only covers the part before
        /// queuing.
        /// </summary>
        private void Normalize(IPlugin plugin)
        {
            try
            {
                if (plugin is null)
                    return;
                if (plugin.ChildMode)
                {
                    Plugin parentPlugin = plugin.ParentPlugin as Plugin;
                    if (parentPlugin != null && parentPlugin.Name == "IndicatorsServiceLayer") 
                    {
                        parentPlugin.Populate(new PluginParameters(Const.DEFAULT_PARAMETER, 
                            plugin));
                        plugin = parentPlugin;
                    }
                }
                _ = Application.Instance.Dispatcher.InvokeAsync(() =>
                {
                    // A minimized window is restored to Normal before it gets focus. Maximized or
                    // normal windows keep their state.
                    if (plugin.Window.WindowState == NativeWindowState.Minimized)
                        plugin.Window.WindowState = NativeWindowState.Normal;
                    plugin.Window.Focus();
                    return false;
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
        /// <summary>
        /// Activation is the same restore-and-focus step used when an existing plugin is reused
        /// while opening.
        /// </summary>
        private void ProcessApplicationCommandActivatePlugin(ApplicationCommandActivatePlugin e)
        {
            Normalize(e.Plugin);
        }
    }
}
