using System.Windows.Forms;

namespace PF3_Updater
{
    public partial class Form2 : Form
    {
        public Form2()
        {
            InitializeComponent();
            label1.Text = Program.messageString;
            button2.Visible = Program.showPDF;     // Version history only until it has been shown
        }
    }
}
