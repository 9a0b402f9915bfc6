/*
 * Builds a small notice window entirely in code. The constructor gives it a fixed dialog border
 * and keeps it above other windows. It then places a message label and two buttons at set pixel
 * positions inside a 360 by 110 client area. The open button's handler holds on to the ribbon it
 * was given and uses it only when clicked.
 */
using System.Windows.Forms;
using Autodesk.Revit.UI;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Tells that spreadsheets of this model changed. "Open DraftXL" raises ShouldOpenDraftXL and
    /// closes; Dismiss only closes.
    /// </summary>
    public class ModelessDraftXLNotice : Form
    {
        public ModelessDraftXLNotice(GARRILORRibbon ribbon, UIApplication uiapp)
        {
            Text = "DraftXL";
            ClientSize = new System.Drawing.Size(360, 110);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            // With manual placement the form appears at its Location, so the caller sets that
            // before showing it.
            StartPosition = FormStartPosition.Manual;
            TopMost = true;

            var MessageLabel = new Label();
            MessageLabel.SetBounds(12, 12, 336, 44);
            MessageLabel.Text = "Spreadsheets of this model have changed since they were last placed.";
            var OpenButton = new Button();
            OpenButton.SetBounds(160, 72, 100, 26);
            OpenButton.Text = "Open DraftXL";
            OpenButton.Click += (s, e) => { ribbon.ShouldOpenDraftXL.Raise(); Close(); };
            var DismissButton = new Button();
            DismissButton.SetBounds(268, 72, 80, 26);
            DismissButton.Text = "Dismiss";
            DismissButton.Click += (s, e) => Close();
            Controls.Add(MessageLabel);
            Controls.Add(OpenButton);
            Controls.Add(DismissButton);
        }
    }
}
