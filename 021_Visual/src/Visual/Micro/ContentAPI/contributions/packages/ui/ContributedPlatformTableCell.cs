/*
 * Builds the widgets for one table cell that shows a platform row: Install and Remove buttons, a
 * second Install button with a version chooser, another version chooser, and a panel holding an
 * embedded WebBrowser with an HTML description. The constructor creates all of these and puts the
 * browser into the panel. getCellEditorValue hands back the ContributedPlatformReleases row object
 * held in editorValue.
 */
using System.Windows.Forms;

namespace Visual.Micro.ContentAPI.contributions.packages.ui {
    public class ContributedPlatformTableCell {

        Panel panel;
        private Button installButton;
        private Button removeButton;
        private Control removeButtonPlaceholder;
        private Control installButtonPlaceholder;
        private ComboBox downgradeChooser;
        private ComboBox versionToInstallChooser;
        private Button downgradeButton;
        private Panel buttonsPanel;
        Label statusLabel = null;

        /// <summary>
        /// The row object returned as this cell's editor value by getCellEditorValue.
        /// </summary>
        ContributionIndexTableModel.ContributedPlatformReleases editorValue;

        public ContributedPlatformTableCell() {
            // make a buttons
            installButton = new Button();
            installButton.Text = "Install";

            removeButton = new Button();
            removeButton.Text = "Remove";

            downgradeButton = new Button();
            downgradeButton.Text = "Install";
            downgradeChooser = new ComboBox();
            downgradeChooser.Items.Add("-"); // empty list otherwise

            versionToInstallChooser = new ComboBox();
            versionToInstallChooser.Items.Add("-"); // empty list otherwise

            panel = new Panel();
            // The panel must exist before this call, because the browser is added as its child.
            makeNewDescription(panel);

        }

        /// <summary>
        /// Creates a WebBrowser, gives it fixed HTML with zero body margins and a Verdana-style
        /// font, adds it to the given panel and returns it. Each call adds one more browser to the
        /// panel's Controls.
        /// </summary>
        System.Windows.Forms.WebBrowser makeNewDescription(Panel panel) {
            WebBrowser newDescription;
            if (panel.Controls.Count > 0) {
            }
            newDescription = new WebBrowser();

            HtmlDocument doc = newDescription.Document;
            // Document was read before this assignment, so it does not reflect this HTML.
            newDescription.DocumentText = "<html><body><style>body { margin: 0; padding: 0;font-family: Verdana, Geneva, Arial, Helvetica, sans-serif;font-size: 100%;font-size: 0.95em; }</style><h1>a board name!!</h1></body></html>";

            panel.Controls.Add(newDescription);
            return newDescription;
        }

        protected void onRemove(ContributedPlatform contributedPlatform) {
        }

        protected void onInstall(ContributedPlatform contributedPlatform, ContributedPlatform installed) {
        }

        public object getCellEditorValue() {
            return editorValue;
        }
    }
}
