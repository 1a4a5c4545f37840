using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace DVD_Protection
{
    /// <summary>
    /// Create CPI disc: the burning options of Form2 for this burn, and the files to burn. When the
    /// burn follows a conversion (isAutoStart) the list holds the converted image and stays as it
    /// is; otherwise Add picks the files.
    /// </summary>
    public class Form3 : Form2
    {
        protected ListBox listBox_Files;
        protected Button btn_Add;

        public Form3(List<string> drivelist, string drive, string dvdSpeed, string dvdDLSpeed, string bdSpeed, string bdDLSpeed, bool verify, bool eject, bool isAutoStart, List<string> buildpath)
            : base(drivelist, drive, dvdSpeed, dvdDLSpeed, bdSpeed, bdDLSpeed, verify, eject)
        {
            Text = "Create CPI disc";
            ClientSize = new Size(300, 340);
            listBox_Files = new ListBox();
            listBox_Files.Location = new Point(12, nextTop + 30);
            listBox_Files.Size = new Size(276, 64);
            listBox_Files.Items.AddRange(buildpath.ToArray());
            btn_Add = new Button();
            btn_Add.Text = "Add...";
            btn_Add.Location = new Point(12, nextTop + 100);
            btn_Add.Enabled = !isAutoStart;
            btn_Add.Click += new EventHandler(btn_Add_Click);
            Controls.Add(listBox_Files);
            Controls.Add(btn_Add);
        }

        private void btn_Add_Click(object sender, EventArgs e)
        {
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.Multiselect = true;
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                listBox_Files.Items.AddRange(dlg.FileNames);
            }
        }

        public List<string> returnBuildFilePath()
        {
            List<string> files = new List<string>();
            foreach (object item in listBox_Files.Items)
            {
                files.Add(item.ToString());
            }
            return files;
        }
    }
}
