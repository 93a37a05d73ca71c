/*
 * Builds the Windows Forms controls for one platform row: install, remove and downgrade buttons,
 * two version combo boxes that each start with a single "-" entry, and a panel. The constructor
 * places an embedded WebBrowser into the panel to show the description. getCellEditorValue returns
 * the editorValue field, a ContributedPlatformReleases group from ContributionIndexTableModel.
 */
using System;
using System.Windows.Forms;
using cc.arduino.contributions.packages.ui;
using cc.arduino.packages.debugging;
using cc.arduino.packages;
using cc.arduino.contributions.packages;
using cc.arduino.packages.uploaders;

namespace cc.arduino.contributions.packages.ui
{
    public class ContributedPlatformTableCell
    {
        Panel panel;
        Button installButton, removeButton;
        Control removeButtonPlaceholder, installButtonPlaceholder;
        ComboBox downgradeChooser, versionToInstallChooser;
        Button downgradeButton;
        Panel buttonsPanel, inactiveButtonsPanel;

        Label statusLabel;

        ContributionIndexTableModel.ContributedPlatformReleases editorValue;

        public ContributedPlatformTableCell()
        {
            installButton = new Button();
            installButton.Text = "Install";

            removeButton = new Button();
            removeButton.Text = "Remove";

            downgradeButton = new Button();
            downgradeButton.Text = "Install";

            downgradeChooser = new ComboBox();
            downgradeChooser.Items.Add("-");

            versionToInstallChooser = new ComboBox();
            versionToInstallChooser.Items.Add("-");

            panel = new Panel();

            makeNewDescription(panel);
        }

        /// <summary>
        /// Sets DocumentText to a small style block (margin, padding, Verdana-family font at
        /// 0.95em) followed by a placeholder heading. The browser is added to the given panel and
        /// also returned.
        /// </summary>
        private WebBrowser makeNewDescription(Panel panel)
        {
            WebBrowser wb = new WebBrowser();
            HtmlDocument ht = wb.Document;
            wb.DocumentText = "<style>body {"
+ " margin: 0;"
+ " padding: 0;"
+ "font-family: Verdana, Geneva, Arial, Helvetica, sans-serif;"
+ "font-size: 100%;"
+ "font-size: 0.95em;"
+ " }</style><h1>a board name!!</h1>";
            panel.Controls.Add(wb);
            return wb;
        }

        /// <summary>
        /// Empty hooks that take the platform to remove, or the platform to install together with
        /// the installed one.
        /// </summary>
        protected void onRemove(ContributedPlatform contributedPlatform)
        {
        }
        protected void onInstall(ContributedPlatform contributedPlatform, ContributedPlatform installed)
        {
        }
        public Object getCellEditorValue()
        {
            return editorValue;
        }
    }
}
