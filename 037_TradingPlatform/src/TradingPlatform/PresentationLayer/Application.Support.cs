/*
 * Holds start-up helpers. UserAuthorization returns at once for a custom login. Otherwise it
 * connects to the authorization server and closes the application on the dispatcher if that
 * connection does not reach Connected. ConnectionsOnConnectionCompleted handles the settings
 * wizard's callback: it connects the new connection in the background and, given an account name,
 * loads that account's workspace and removes one other.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    public partial class Application
    {
        #region Fields

        /// <summary>
        /// Set once the update sound has played, so UpdatesManagerStateChanged plays it at most
        /// once per run.
        /// </summary>
        private bool needInformAboutUpdate;

        #endregion

        #region Methods

        public bool NeedDisplayQuantityInLots(SymbolType symbolType)
        {
            // symbolType is ignored; the result is the cached setting that OnUpdateSettings reads.
            return this.displayQuantityInLots;
        }
        #endregion

        /// <summary>
        /// Start UserAuthorization
        /// </summary>
        private void UserAuthorization()
        {
            try
            {
                if (CustomLogin)
                {
                    return;
                }
                else
                {
                    Core.Instance.Licences.ConnectToAuthServer();

                    if (Core.Instance.Licences.State != ConnectionState.Connected)
                    {
                        // Close is dispatched to the UI dispatcher because this method runs on a
                        // background task when authorization is forced.
                        Dispatcher.InvokeAsync(() => ShowformWithoutAuthorization());
                    }
                    else
                    {
                        UserNotAuthorizeYet();
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private bool ShowformWithoutAuthorization()
        {
            Close();
            return true;
        }

        private IPlugin SayHelloPlugin()
        {
            return CreatePlugin(Constants.HelloPanelName);
        }

        private void ConnectionsOnConnectionCompleted(ConnectionInfo connectionInfo, string connectedAccountName)
        {
            try
            {
                if (connectionInfo == null)
                {
                    return;
                }

                var connection = Core.Instance.Connections.CreateConnection(connectionInfo);

                if (connection != null)
                {
                    Task.Factory.StartNew(() => connection.Connect());
                }

                if (!string.IsNullOrEmpty(connectedAccountName))
                {
                    var workspacePath = Path.Combine(FilesHelper.PathDefaultsWorkspacesFolder, connectedAccountName);
                    var demoWorkspacePath = Path.Combine(FilesHelper.PathWorkspacesFolder, connectedAccountName);


                    // The default workspace is copied only if it exists. File.Copy throws when the
                    // target already exists, and the catch then logs it, skipping the workspace
                    // steps below.
                    if (File.Exists(workspacePath))
                    {
                        File.Copy(workspacePath, demoWorkspacePath);
                    }


                    var demoWorkspace = this.windowsFormsManager.AddWorkspace(connectedAccountName, false, WorkspaceState.NotInitialized);
                    demoWorkspace.Load(demoWorkspacePath, true, true);
                    // The new workspace becomes active before any other one is removed.
                    ActiveWorkspace = demoWorkspace;

                    // Only the first workspace other than the new one is removed; any further
                    // workspaces stay.
                    var oldWorkspace = this.windowsFormsManager.Workspaces.FirstOrDefault(w => w != demoWorkspace);
                    if (oldWorkspace != null)
                    {
                        this.windowsFormsManager.RemoveWorkspace(oldWorkspace.Id);
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, appended to the connection-completed error
                // text.
                Core.Instance.Loggers.Log(Strings.ConnectionCompletedError + ex.Message, LoggingLevel.Error);
            }
        }
    }
}
