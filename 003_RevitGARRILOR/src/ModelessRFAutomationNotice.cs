/*
 * A topmost notice that counts down once shown and then starts automation by itself. The
 * constructor fills the label and starts a one-second WinForms timer. Each tick lowers SecondsLeft
 * and redraws the text. The tick that reaches zero stops the timer, raises the ribbon's
 * ShouldStartRFAutomation and closes the form. The fields hold what the tick handler needs after
 * the constructor returns.
 */
using System;
using System.Windows.Forms;
using Autodesk.Revit.UI;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Tells that automation tasks wait for this Revit year. An unattended start has nobody to
    /// click, so after a short countdown it raises ShouldStartRFAutomation and closes; Cancel
    /// closes it without starting.
    /// </summary>
    public class ModelessRFAutomationNotice : Form
    {
        private const int CountdownSeconds = 5;
        private readonly GARRILORRibbon ribbon;
        private readonly Label MessageLabel = new Label();
        private readonly Button CancelNoticeButton = new Button();
        private readonly Timer CountdownTimer = new Timer();
        private int SecondsLeft = CountdownSeconds;

        public ModelessRFAutomationNotice(GARRILORRibbon ribbon, UIApplication uiapp)
        {
            this.ribbon = ribbon;
            Text = "RF Automation";
            ClientSize = new System.Drawing.Size(400, 130);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.Manual;
            TopMost = true;

            MessageLabel.SetBounds(12, 12, 376, 60);
            CancelNoticeButton.SetBounds(300, 90, 88, 26);
            CancelNoticeButton.Text = "Cancel";
            // Stopping the timer before Close means no later tick can raise
            // ShouldStartRFAutomation.
            CancelNoticeButton.Click += (s, e) => { CountdownTimer.Stop(); Close(); };
            Controls.Add(MessageLabel);
            Controls.Add(CancelNoticeButton);
            ShowCountdown();

            CountdownTimer.Interval = 1000;
            CountdownTimer.Tick += CountdownTimer_Tick;
            CountdownTimer.Start();
        }

        private void ShowCountdown()
        {
            MessageLabel.Text = "Automation tasks are waiting for Revit " + GARRILORRibbon.VersionYear + ".\nStarting in " + SecondsLeft + " seconds.";
        }

        private void CountdownTimer_Tick(object sender, EventArgs e)
        {
            // With CountdownSeconds at 5, the ticks take SecondsLeft to 4, 3, 2, 1 and 0. The
            // fifth tick, about five seconds after opening, is the one that passes the check
            // below.
            SecondsLeft -= 1;
            ShowCountdown();
            if (SecondsLeft > 0) return;
            CountdownTimer.Stop();
            ribbon.ShouldStartRFAutomation.Raise();
            Close();
        }
    }
}
