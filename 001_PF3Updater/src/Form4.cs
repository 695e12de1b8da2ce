/*
 * A dialog that shows Program.messageString and closes on OK, which Return also presses as the
 * accept button.
 */
using System;
using System.Windows.Forms;

namespace PF3_Updater
{
    public partial class Form4 : Form
    {
        public Form4()
        {
            InitializeComponent();
            label1.Text = Program.messageString;
        }

        private void button1_Click(object sender, EventArgs e)
        {
            Close();
        }
    }
}
