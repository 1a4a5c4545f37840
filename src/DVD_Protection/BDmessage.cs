/*
 * Shows a localized notice with OK and Cancel buttons and returns the choice as the dialog result;
 * OK also stores the "don't ask again" checkbox in user settings. SizeMessage reuses the same
 * layout for a size warning. It hides the checkbox and returns OK without saving anything. A third
 * button returns Yes. Language is virtual and is called from the base constructor, so a
 * SizeMessage gets its own texts before its constructor body runs.
 */
using System;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Resources;
using System.Reflection;

namespace DVD_Protection
{
    public partial class BDmessage : Form
    {
        /// <summary>
        /// The field initializer runs before the base constructor body, so the manager is ready
        /// when that constructor calls the virtual Language.
        /// </summary>
        protected ResourceManager rm = new ResourceManager("DVD_Protection.LanguagesForm", Assembly.GetExecutingAssembly());
        public BDmessage()
        {
            InitializeComponent();
            MinimizeBox = false;
            MaximizeBox = false;
            label_message.AutoSize = true;
            // A height of zero leaves the height unbounded, so the auto-sized message wraps at 350
            // pixels wide and grows downward.
            label_message.MaximumSize = new Size(350, 0);
            btn_half.Visible = false;
            // Runs after InitializeComponent so the resource strings replace the designer texts;
            // for a SizeMessage this calls the override.
            Language();
        }

        public virtual void Language()
        {
            btn_OK.Text = rm.GetString("btn_OK");
            btn_cancel.Text = rm.GetString("btn_cancel");
            this.Text = rm.GetString("remark2");
            label_message.Text = rm.GetString("remark2_content");
        }

        public virtual void btn_OK_Click(Object sender, EventArgs e)
        {
            // The setting is saved before closing, so the choice is written even if the caller
            // ignores the result.
            Properties.Settings.Default.BDmessage_dontask = chk_dontaskagain.Checked;
            Properties.Settings.Default.Save();
            DialogResult = DialogResult.OK;
            Close();
        }
        public void btn_cancel_Click(Object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        public virtual void btn_half_Click(Object sender, EventArgs e)
        { }
    }

    public class SizeMessage : BDmessage
    {
        /// <summary>
        /// The base constructor has already set the sizeerr text, so it is only swapped when diso
        /// exceeds 47732: 50000 shows sizeerr2, 40000 keeps sizeerr.
        /// </summary>
        public SizeMessage(Int64 diso, Int64 halfdiso)
        {
            btn_half.Visible = false;
            chk_dontaskagain.Visible = false;
            if (diso > 47732)
            {
                label_message.Text = rm.GetString("sizeerr2");
            }
        }

        public override void Language()
        {
            btn_OK.Text = rm.GetString("btn_download");
            btn_cancel.Text = rm.GetString("btn_cancel");
            btn_half.Text = "Ylä";
            this.Text = rm.GetString("sizeerrtitle");
            label_message.Text = rm.GetString("sizeerr");
        }

        /// <summary>
        /// Unlike the base handler, this leaves the saved setting alone, since the checkbox is
        /// hidden here.
        /// </summary>
        public override void btn_OK_Click(Object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// Yes lets the caller tell this third choice apart from OK and Cancel.
        /// </summary>
        public override void btn_half_Click(Object sender, EventArgs e)
        {
            DialogResult = DialogResult.Yes;
            Close();
        }
    }
}
