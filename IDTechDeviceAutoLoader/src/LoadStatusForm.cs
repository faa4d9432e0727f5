/*
 * Shows timestamped progress lines in a read-only text box, logs each one, and passes writes from
 * other threads to the UI thread. ShowBlockingWaitTime uses the same path to count down on one
 * line. All calls do nothing while the form is hidden.
 */
using System;
using System.Windows.Forms;

namespace IDTechDeviceAutoLoader
{
    public partial class LoadStatusForm : Form
    {
        public LoadStatusForm()
        {
            InitializeComponent();

            this.Text = "Device Loader v2.23.2103.2209";
        }

        public void AllowClose(bool AllowClose)
        {
            CloseButton.Enabled = AllowClose;
        }

        public void SetTextToSucccessColor()
        {
            // Invoke runs synchronously, so a caller on another thread waits until the UI thread
            // has applied the colour.
            if (this.Visible == true)
                StatusTextBox.Invoke(new Action(() => { StatusTextBox.ForeColor = System.Drawing.Color.Green; }));
        }

        public void SetTextToFailedColor()
        {
            if (this.Visible == true)
                StatusTextBox.Invoke(new Action(() => { StatusTextBox.ForeColor = System.Drawing.Color.Red; }));
        }

        public void AddStatusLine(string StatusMessage, bool OverwriteLastLine = false)
        {
            try
            {
                xCore.modLogger.Logger.Log("Enter");

                // Messages sent while the form is hidden are neither shown nor logged; only the
                // Enter and Exit lines are logged.
                if(this.Visible == true)
                {
                    xCore.modLogger.Logger.Log(StatusMessage);

                    if (StatusTextBox.InvokeRequired)
                    {
                        // BeginInvoke queues the write without waiting, so the line may appear
                        // after this method returns.
                        StatusTextBox.BeginInvoke(new Action(() => { WriteStatusLine(StatusMessage, OverwriteLastLine); }));
                    }
                    else
                    {
                        WriteStatusLine(StatusMessage, OverwriteLastLine);
                    }
                }
            }
            catch (Exception ex)
            {
                xCore.modLogger.Logger.LogException_LogOnly(ex, "");
            }
            finally
            {
                xCore.modLogger.Logger.Log("Exit");
            }
        }

        private void WriteStatusLine(string StatusMessage, bool OverwriteLastLine = false)
        {
            if (OverwriteLastLine)
            {
                // Keeps the text up to the last ']' and swaps what follows, leaving the old
                // timestamp. For example, "[10:00:01] 5 seconds remaining" becomes "[10:00:01] 4
                // seconds remaining". With no ']', LastIndexOf gives -1, so Remove(0) clears
                // everything.
                StatusTextBox.Text = StatusTextBox.Text.Remove(StatusTextBox.Text.LastIndexOf(']') + 1);

                StatusTextBox.AppendText(" " + StatusMessage);
            }
            else
            {
                // Adds a newline only between lines, so the first line has none before it.
                if(StatusTextBox.Text != "")
                {
                    StatusTextBox.AppendText(Environment.NewLine);
                }
                
                StatusTextBox.AppendText("[" + DateTime.Now.ToString("HH:mm:ss") + "] " + StatusMessage);
            }
        }

        public void ShowBlockingWaitTime(int Seconds)
        {
            if(this.Visible == true)
            {
                xCore.modLogger.Logger.Log("Waiting for " + Seconds + " seconds");
                AddStatusLine(Seconds + " seconds remaining");
                // Blocks the calling thread about one second per step, rewriting the last line
                // each time. A value of zero or less shows only the first line.
                while (Seconds > 0)
                {
                    Seconds--;
                    System.Threading.Thread.Sleep(1000);
                    AddStatusLine(Seconds + " seconds remaining", true);
                }
            }
        }

        private void CloseButton_Click(object sender, EventArgs e)
        {
            Close();
        }
    }
}
