/*
 * A modal dialog that turns what the user typed into a single result string, which returnmsg hands
 * back. btn_OK_Click checks the text box and stores either the cleaned digits or a message from
 * Strings in rtn, and it mirrors that value into the box. Because btn_OK carries DialogResult.OK,
 * the dialog closes on every OK click, so the result read afterwards may be a message rather than
 * a number. The auto check box starts hidden. When it is checked, it empties and disables the box,
 * and OK then stores a fixed text.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace DVD_Protection
{
    public class LayerBreakForm : Form
    {
        /// <summary>
        /// This is the dialog's only output. Until OK is clicked, it holds the same default text
        /// that textBox1 starts with, so a dialog closed through Cancel returns that text.
        /// </summary>
        string rtn;
        ResourceManager rm;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public LayerBreakForm() 
        {
            this.rtn = "默认值(4169664)";
            this.rm = new ResourceManager("Strings", Assembly.GetExecutingAssembly());
            this.InitializeComponent();
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.LayerBreakLanguage();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void LayerBreakLanguage()
        {

        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void checkBox_auto_CheckedChanged(object sender, EventArgs e)
        {
            if (this.checkBox_auto.Checked)
            {
                this.textBox1.Text = "";
                this.textBox1.Enabled = false;
            }
            else
            {
                this.textBox1.Enabled = true;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void btn_OK_Click(object sender, EventArgs e)
        {
            string text = this.textBox1.Text;
            // The parsed number is used only for the range check. The caller still gets a string.
            int layerBreak = 0;
            if (!this.checkBox_auto.Checked)
            {
                // Stops at the first non-digit and puts a message in the box, which is then the
                // result.
                foreach (char c in text)
                {
                    if (c < '0' || c > '9')
                    {
                        this.rtn = this.textBox1.Text = Strings.LB_OnlyNum;
                        return;
                    }
                }
                // This counts leading zeros so they can be stripped. For example, "00420" gives 2
                // and becomes "420".
                int leadingZeros = 0;
                for (int i = 0; i < this.textBox1.Text.Length; i++)
                {
                    if ((this.textBox1.Text[i] != '0') || (this.textBox1.Text.Length <= 1))
                    {
                        break;
                    }
                    leadingZeros++;
                }
                // Input that is all zeros, and also an empty box (0 zeros equals length 0), lands
                // in the else branch. For example, "000" counts 3, which equals its length.
                if (leadingZeros != this.textBox1.Text.Length)
                {
                    text = this.textBox1.Text.Substring(leadingZeros, this.textBox1.Text.Length - leadingZeros);
                }
                else
                {
                    this.rtn = this.textBox1.Text = Strings.LB_ZeroNotAllowed;
                    return;
                }
                this.textBox1.Text = text;
                // Capping the input at seven digits keeps Convert.ToInt32 from overflowing,
                // because 9999999 fits in an Int32.
                if (text.Length > 7)
                {
                    this.textBox1.Text = Strings.LB_InputNumberTooLong;
                }
                else
                {
                    layerBreak = Convert.ToInt32(text);
                    // 0x3fb000 is 4169728, so "4169729" is rejected while the default 4169664
                    // would pass.
                    if (layerBreak > 0x3fb000)
                    {
                        this.textBox1.Text = Strings.LB_InputNumberTooLarge;
                    }
                }
                // This copies whatever the box now holds. On success that is the trimmed digits,
                // and after a too-long or too-large check it is the message text.
                this.rtn = this.textBox1.Text;
            }
            else
            {
                // This branch runs only when checkBox_auto is checked, and that box is set
                // invisible in InitializeComponent.
                this.rtn = "自动检测";
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string returnmsg()
        {
            return this.rtn;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void InitializeComponent()
        {
            this.btn_OK = new Button();
            this.btn_cancel = new Button();
            this.textBox1 = new TextBox();
            this.LayerBreak_Label1 = new Label();
            this.checkBox_auto = new CheckBox();
            base.SuspendLayout();
            this.btn_OK.DialogResult = DialogResult.OK;
            this.btn_OK.Location = new Point(0x153, 0x29);
            this.btn_OK.Name = "btn_OK";
            this.btn_OK.Size = new Size(0x4b, 0x17);
            this.btn_OK.TabIndex = 0;
            this.btn_OK.Text = "确定";
            this.btn_OK.UseVisualStyleBackColor = true;
            this.btn_OK.Click += new EventHandler(this.btn_OK_Click);
            this.btn_cancel.DialogResult = DialogResult.Cancel;
            this.btn_cancel.Location = new Point(420, 0x29);
            this.btn_cancel.Name = "btn_cancel";
            this.btn_cancel.Size = new Size(0x4b, 0x17);
            this.btn_cancel.TabIndex = 1;
            this.btn_cancel.Text = "取消";
            this.btn_cancel.UseVisualStyleBackColor = true;
            this.textBox1.Location = new Point(0x58, 13);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new Size(0x196, 0x16);
            this.textBox1.TabIndex = 2;
            this.textBox1.Text = "默认值(4169664)";
            this.LayerBreak_Label1.AutoSize = true;
            this.LayerBreak_Label1.Location = new Point(13, 0x10);
            this.LayerBreak_Label1.Name = "LayerBreak_Label1";
            this.LayerBreak_Label1.Size = new Size(0x45, 12);
            this.LayerBreak_Label1.TabIndex = 3;
            this.LayerBreak_Label1.Text = "Layerbreak：";
            this.checkBox_auto.AutoSize = true;
            this.checkBox_auto.Location = new Point(0x58, 0x2d);
            this.checkBox_auto.Name = "checkBox_auto";
            this.checkBox_auto.Size = new Size(0x2f, 0x10);
            this.checkBox_auto.TabIndex = 4;
            this.checkBox_auto.Text = "自动";
            this.checkBox_auto.UseVisualStyleBackColor = true;
            this.checkBox_auto.Visible = false;
            this.checkBox_auto.CheckedChanged += new EventHandler(this.checkBox_auto_CheckedChanged);
            base.AutoScaleDimensions = new SizeF(6f, 12f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new Size(0x1f9, 0x4a);
            base.Controls.Add(this.checkBox_auto);
            base.Controls.Add(this.LayerBreak_Label1);
            base.Controls.Add(this.textBox1);
            base.Controls.Add(this.btn_cancel);
            base.Controls.Add(this.btn_OK);
            this.Name = "LayerBreakForm";
            this.Text = "LayerBreak";
            base.ResumeLayout(false);
            base.PerformLayout();
        }

        private Button btn_cancel;
        private Button btn_OK;
        private CheckBox checkBox_auto;
        private Label LayerBreak_Label1;
        private TextBox textBox1;
        private IContainer components;
    }
}
