/*
 * Windows form that offers a full or beta upgrade of the product that globalVars.Initialise finds
 * for the install folder. The constructor sets AppInstallFolder before calling Initialise, then
 * builds the title and enables both buttons only when a product was found. A click, or the Shown
 * handler, calls RunUpgrade. RunUpgrade runs CodeUpgrader, records the check date, and shows the
 * returned HTML as plain text.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using CheckForUpgrade.AppCode;

namespace CheckForUpgrade
{
    class FormUpgrade : Form
    {
        internal SystemVars globalVars = new SystemVars();
        internal bool productFound;
        internal Label lblTitle = new Label { Dock = DockStyle.Top, Height = 40, Font = new Font(FontFamily.GenericSansSerif, 12) };
        internal Button btnFull = new Button { Text = "Upgrade", AutoSize = true };
        internal Button btnBeta = new Button { Text = "Upgrade to Beta", AutoSize = true };
        internal TextBox txtResult = new TextBox { Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical };

        public FormUpgrade(string[] args)
        {
            bool fromPT = args.Any(a => a.Equals("/fromPT", StringComparison.OrdinalIgnoreCase));

            // Both callers start ZalteNo.exe inside the install folder; the registry replaces this
            globalVars.AppInstallFolder = Application.StartupPath;
            productFound = globalVars.Initialise();

            // versiontitle is appended directly and carries its own leading space, so the tests
            // expect titles ending in " V1.0.0".
            lblTitle.Text = productFound ? globalVars.title + globalVars.versiontitle : "No product found to upgrade";
            Text = lblTitle.Text;
            btnFull.Enabled = btnBeta.Enabled = productFound;
            btnFull.Click += (s, e) => RunUpgrade(false);
            btnBeta.Click += (s, e) => RunUpgrade(true);

            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 40 };
            buttons.Controls.AddRange(new Control[] { btnFull, btnBeta });
            // The Fill text box is added before the Top and Bottom panels. WinForms lays docked
            // controls out from the back of the z-order, so Fill gets only the space those two
            // leave.
            Controls.Add(txtResult);
            Controls.Add(buttons);
            Controls.Add(lblTitle);
            ClientSize = new Size(520, 300);

            // From the add-in: check by itself when the last check is 3 days old or more
            Shown += (s, e) =>
            {
                // With no product, the short-circuit skips the registry check entirely.
                if (productFound && fromPT && SinceLastUpdateCheck.RegistryHelper.DoWeNeedToCheckForUpdate()) RunUpgrade(false);
            };
        }

        internal void RunUpgrade(bool beta)
        {
            btnFull.Enabled = btnBeta.Enabled = false;
            txtResult.Text = "Downloading...";
            Cursor = Cursors.WaitCursor;
            // DoUpgrade is awaited synchronously on the UI thread, so the form is repainted first
            // to show the disabled buttons and the Downloading text.
            Refresh();

            string html = new CodeUpgrader().DoUpgrade(beta, globalVars).GetAwaiter().GetResult();
            // The date is saved whatever the result, including a failed download.
            SinceLastUpdateCheck.RegistryHelper.SaveUpdateCheckDate();

            // Line breaks are converted before entities are decoded, so an encoded "&lt;br&gt;"
            // stays literal text. A success reads "Update completed successfully.", a blank line,
            // then finishTxt.
            txtResult.Text = WebUtility.HtmlDecode(Regex.Replace(html, @"<br>\s*", Environment.NewLine))
                + Environment.NewLine + Environment.NewLine + globalVars.finishTxt;
            Cursor = Cursors.Default;
        }
    }
}
