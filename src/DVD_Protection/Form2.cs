/*
 * Builds the burning options dialog entirely in code. AddRow stacks each labelled combo box 30
 * pixels below the previous one by advancing nextTop, and the check boxes take the position left
 * after the last row. Each return* method reads the current control value, so it is meaningful
 * once the dialog has closed with OK.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace DVD_Protection
{
    /// <summary>
    /// Default burning options: the writer, the write speed for each kind of disc, and whether the
    /// burnt disc is verified and ejected. OK closes with DialogResult.OK and the caller reads the
    /// choices back through the return* methods; an empty speed leaves the burner's own.
    /// </summary>
    public class Form2 : Form
    {
        protected ComboBox comboBox_Drive;
        protected ComboBox comboBox_DVDSpeed;
        protected ComboBox comboBox_DVDDLSpeed;
        protected ComboBox comboBox_BDSpeed;
        protected ComboBox comboBox_BDDLSpeed;
        protected CheckBox checkBox_Verify;
        protected CheckBox checkBox_Eject;
        protected Button btn_OK;
        protected Button btn_Cancel;
        /// <summary>
        /// The y position of the next row. It starts at 12, and after the five AddRow calls it is
        /// 162, which is where the two check boxes are placed.
        /// </summary>
        protected int nextTop = 12;

        public Form2(List<string> drivelist, string drive, string dvdSpeed, string dvdDLSpeed, string bdSpeed, string bdDLSpeed, bool verify, bool eject)
        {
            Text = "Default burning options";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ClientSize = new Size(300, 230);
            // The writer list is switched to DropDownList so that only a listed drive can be
            // chosen; a drive not in drivelist leaves nothing selected.
            comboBox_Drive = AddRow("Writer", drivelist.ToArray(), drive);
            comboBox_Drive.DropDownStyle = ComboBoxStyle.DropDownList;
            // All four speed boxes share this list but keep the editable style, so a typed speed
            // not in the list is still returned through Text.
            string[] speeds = new string[] { "", "MAX", "2x", "4x", "8x", "16x" };
            comboBox_DVDSpeed = AddRow("DVD speed", speeds, dvdSpeed);
            comboBox_DVDDLSpeed = AddRow("DVD DL speed", speeds, dvdDLSpeed);
            comboBox_BDSpeed = AddRow("BD speed", speeds, bdSpeed);
            comboBox_BDDLSpeed = AddRow("BD DL speed", speeds, bdDLSpeed);
            checkBox_Verify = new CheckBox();
            checkBox_Verify.Text = "Verify disc";
            checkBox_Verify.Checked = verify;
            checkBox_Verify.Location = new Point(12, nextTop);
            checkBox_Eject = new CheckBox();
            checkBox_Eject.Text = "Eject disc";
            checkBox_Eject.Checked = eject;
            checkBox_Eject.Location = new Point(150, nextTop);
            btn_OK = new Button();
            btn_OK.Text = "OK";
            btn_OK.DialogResult = DialogResult.OK;
            // With a client height of 230 the buttons sit at y 195, and the bottom-right anchor
            // keeps them in the corner if the form is resized.
            btn_OK.Location = new Point(132, ClientSize.Height - 35);
            btn_Cancel = new Button();
            btn_Cancel.Text = "Cancel";
            btn_Cancel.DialogResult = DialogResult.Cancel;
            btn_Cancel.Location = new Point(213, ClientSize.Height - 35);
            btn_OK.Anchor = btn_Cancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            Controls.AddRange(new Control[] { checkBox_Verify, checkBox_Eject, btn_OK, btn_Cancel });
            AcceptButton = btn_OK;
            CancelButton = btn_Cancel;
        }

        /// <summary>
        /// Adds a labelled combo box below the previous row, holding items and showing text.
        /// </summary>
        protected ComboBox AddRow(string label, string[] items, string text)
        {
            Label name = new Label();
            name.Text = label;
            name.AutoSize = true;
            name.Location = new Point(12, nextTop + 4);
            ComboBox box = new ComboBox();
            box.Items.AddRange(items);
            box.Location = new Point(120, nextTop);
            box.Width = 168;
            // Text is set before the item check so a value outside items still appears in an
            // editable box; SelectedItem is set only for a matching entry.
            box.Text = text;
            if (box.Items.Contains(text))
            {
                box.SelectedItem = text;
            }
            Controls.Add(name);
            Controls.Add(box);
            nextTop += 30;
            return box;
        }

        public string returnSelectedDrive()
        {
            // A null SelectedItem, such as when the saved drive was not in the list, is returned
            // as an empty string.
            return comboBox_Drive.SelectedItem == null ? "" : comboBox_Drive.SelectedItem.ToString();
        }

        public string returnSelectedDVDspeed()
        {
            return comboBox_DVDSpeed.Text;
        }

        public string returnSelectedDVDDLspeed()
        {
            return comboBox_DVDDLSpeed.Text;
        }

        public string returnSelectedBDspeed()
        {
            return comboBox_BDSpeed.Text;
        }

        public string returnSelectedBDDLspeed()
        {
            return comboBox_BDDLSpeed.Text;
        }

        public bool returnVerifyDisc()
        {
            return checkBox_Verify.Checked;
        }

        public bool returnEjectDisc()
        {
            return checkBox_Eject.Checked;
        }
    }
}
