/*
 * Builds the start screen of the backup wizard. LoadPage creates view controllers for the backup,
 * recover and rollback buttons and one info label per button, each addressed inside the bound HTML
 * as "WelcomePage:<id>". Button clicks are raised again as OnBackup, OnRecover and OnRollback, and
 * a back request from the base page is raised again as OnCloseRequestedRequested, so the owner
 * chooses the next page. Hovering the backup or recover button toggles the "visible" class on its
 * info label. UnloadPage and Dispose use the button controllers without null checks, so they need
 * the controllers that LoadPage created.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BackupManagerPlugin.HTML
{
    public class WelcomePage : AbstractPage
    {
        /// <summary>
        /// Element ids are joined to the template name, so this one addresses "WelcomePage:backup".
        /// </summary>
        private const string ID_BACKUP = "backup";

        private const string ID_RECOVER = "recover";

        private const string ID_ROLLBACK = "rollback";

        /// <summary>
        /// Info label ids follow the button order (backup, recover, rollback), and the hover
        /// handlers find the first two labels by these ids.
        /// </summary>
        private const string ID_INFOBLOCK1 = "button1";

        private const string ID_INFOBLOCK2 = "button2";

        private const string ID_INFOBLOCK3 = "button3";

        /// <summary>
        /// CSS class added to an info label while the pointer is over its button and removed when
        /// the pointer leaves.
        /// </summary>
        private const string ID_CLASS_VISIBLE = "visible";

        private ButtonViewController backupButton;

        private LabelViewController backupButtonInfoblock;

        private ButtonViewController recoverButton;

        private LabelViewController recoverButtonInfoblock;

        private ButtonViewController rollbackButton;

        private LabelViewController rollbackButtonInfoblock;

        protected override string Template => "WelcomePage";

        public event EventHandler OnBackup;

        public event EventHandler OnRecover;

        public event EventHandler OnRollback;

        /// <summary>
        /// Raised after the base page handles a back request; on this page the back button is
        /// labelled CLOSE.
        /// </summary>
        public event EventHandler OnCloseRequestedRequested;

        /// <summary>
        /// Each event gets an empty handler here, so the raising methods can call Invoke without a
        /// null check even when nobody has subscribed.
        /// </summary>
        public WelcomePage(IHtmlBindable bindedObject, string ParentID) : base(bindedObject, ParentID)
        {
            OnBackup += (a, b) => { };
            OnRecover += (a, b) => { };
            OnRollback += (a, b) => { };
            OnCloseRequestedRequested += (a, b) => { };
        }

        public override void LoadPage()
        {
            base.LoadPage();
            // Each controller is initialized and populated before its handlers are attached, and
            // its id joins the template and element id, e.g. "WelcomePage:backup".
            this.backupButton = new ButtonViewController(this.bindedObject, this.Template + ":" + ID_BACKUP);
            this.backupButton.Initialize();
            this.backupButton.Populate();
            this.backupButton.Click += this.BackButton_Click;
            this.backupButton.MouseEnter += this.BackupButton_MouseEnter;
            this.backupButton.MouseLeave += this.BackupButton_MouseLeave;
            this.backupButtonInfoblock = new LabelViewController(this.bindedObject, this.Template + ":" + ID_INFOBLOCK1);
            this.backupButtonInfoblock.Initialize();
            this.backupButtonInfoblock.Populate();
            this.recoverButton = new ButtonViewController(bindedObject, Template + ":" + ID_RECOVER);
            this.recoverButton.Initialize();
            this.recoverButton.Populate();
            this.recoverButton.Click += this.RecoverButton_Click;
            this.recoverButton.MouseEnter += this.RecoverButton_MouseEnter;
            this.recoverButton.MouseLeave += this.RecoverButton_MouseLeave;
            this.recoverButtonInfoblock = new LabelViewController(this.bindedObject, this.Template + ":" + ID_INFOBLOCK2);
            this.recoverButtonInfoblock.Initialize();
            this.recoverButtonInfoblock.Populate();
            this.rollbackButton = new ButtonViewController(this.bindedObject, this.Template + ":" + ID_ROLLBACK);
            this.rollbackButton.Initialize();
            this.rollbackButton.Populate();
            this.rollbackButton.Click += this.RollbackButton_Click;
            // The rollback button is created and wired but hidden, and it gets no hover handlers,
            // so this page never shows its info label.
            this.rollbackButton.Visible = false;
            this.rollbackButtonInfoblock = new LabelViewController(this.bindedObject, this.Template + ":" + ID_INFOBLOCK3);
            this.rollbackButtonInfoblock.Initialize();
            this.rollbackButtonInfoblock.Populate();

            // Localize runs last because it sets texts only on controllers that already exist.
            Localize();
        }

        public override void UnloadPage()
        {
            base.UnloadPage();
            DisposeInnerResources();
        }

        public override void Dispose()
        {
            this.DisposeInnerResources();
            base.Dispose();
        }

        protected override void RequestPreviousPage()
        {
            base.RequestPreviousPage();
            this.OnCloseRequestedRequested.Invoke(this, new EventArgs());
        }

        private void RollbackButton_Click(object sender, EventArgs e)
        {
            this.OnRollback.Invoke(sender, e);
        }

        private void RecoverButton_Click(object sender, EventArgs e)
        {
            this.OnRecover.Invoke(sender, e);
        }

        private void BackButton_Click(object sender, EventArgs e)
        {
            this.OnBackup.Invoke(sender, e);
        }

        /// <summary>
        /// The hover handlers change only the label's CSS class; the label text is set once in
        /// Localize.
        /// </summary>
        private void BackupButton_MouseLeave(object sender, EventArgs e)
        {
            this.bindedObject.UpdateHtml($"{this.Template}:{ID_INFOBLOCK1}", HtmlAction.RemoveClass, ID_CLASS_VISIBLE);
        }

        private void BackupButton_MouseEnter(object sender, EventArgs e)
        {
            this.bindedObject.UpdateHtml($"{this.Template}:{ID_INFOBLOCK1}", HtmlAction.AddClass, ID_CLASS_VISIBLE);
        }

        private void RecoverButton_MouseLeave(object sender, EventArgs e)
        {
            this.bindedObject.UpdateHtml($"{this.Template}:{ID_INFOBLOCK2}", HtmlAction.RemoveClass, ID_CLASS_VISIBLE);
        }

        private void RecoverButton_MouseEnter(object sender, EventArgs e)
        {
            this.bindedObject.UpdateHtml($"{this.Template}:{ID_INFOBLOCK2}", HtmlAction.AddClass, ID_CLASS_VISIBLE);
        }

        /// <summary>
        /// Detaches handlers from the buttons, disposes them and nulls the fields, which makes
        /// Localize skip their texts afterwards.
        /// </summary>
        private void DisposeInnerResources()
        {
            this.backupButton.MouseEnter -= this.BackupButton_MouseEnter;
            this.backupButton.MouseLeave -= this.BackupButton_MouseLeave;
            this.backupButton.Click -= this.BackButton_Click;
            this.backupButton.Dispose();
            this.backupButton = null;

            this.recoverButton.Click -= this.RecoverButton_Click;
            this.recoverButton.Dispose();
            this.recoverButton = null;

            this.rollbackButton.Click -= this.RollbackButton_Click;
            this.rollbackButton.Dispose();
            this.rollbackButton = null;
        }

        /// <summary>
        /// Can run at any time: each block checks that its controller exists, so before LoadPage or
        /// after unloading only the title and subtitle are set, and Description is set to empty.
        /// </summary>
        public override void Localize()
        {
            this.Title = loc._("Welcome to backup & restore master");
            this.SubDescription = loc._("Please choose what operation you would like to perform");
            this.Description = string.Empty;

            // BackButton comes from the base page; here it closes the wizard.
            if (this.BackButton != null)
            {
                this.BackButton.Text = loc._("CLOSE");
            }

            if (this.backupButton != null)
            {
                this.backupButton.Text = loc._("Backup settings");
                // The info label is set inside the same check as its button because LoadPage
                // creates the two together.
                this.backupButtonInfoblock.Text = loc._("Make a backup copy of all your settings, including workspaces and layouts, in few clicks. It helps you not to lose your customizations, if something goes wrong.");
            }

            if (this.recoverButton != null)
            {
                this.recoverButton.Text = loc._("Recover settings");
                this.recoverButtonInfoblock.Text = loc._("Restore all your settings from backup copy created before. You can use our daily automatic backups or your own, created manually.");
            }

            if (this.rollbackButton != null)
            {
                this.rollbackButton.Text = loc._("Rollback version");
                this.rollbackButtonInfoblock.Text = loc._("Version rollback process allows you to rewrite Mitano’s core files (excluding your settings) to some previous version while keeping your settings, connections and workspaces");
            }
        }
    }
}
