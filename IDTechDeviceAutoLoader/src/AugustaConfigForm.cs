/*
 * Dialog offering a carriage-return or tab postamble choice, with carriage return preselected,
 * which closes when Start Load is clicked.
 */
using System;
using System.Windows.Forms;

namespace IDTechDeviceAutoLoader
{
    public partial class AugustaConfigForm : Form
    {
        public AugustaConfigForm()
        {
            InitializeComponent();
        }

        private void startLoadBtn_Click(object sender, EventArgs e)
        {
            // Closing is the only action here; the selection stays in the public radio button
            // fields.
            this.Close();
        }

        private void AugustaConfigForm_Load(object sender, EventArgs e)
        {
            
        }

    }
}
