/*
 * Shows a borderless splash window, centred on screen, that displays the loading image from the
 * project resources. The constructor sets colours and position, builds the picture box through
 * InitializeComponent, then removes the window controls and the taskbar entry before assigning the
 * image.
 */
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace DVD_Protection {
   public class LoadForm : Form {
      private System.ComponentModel.IContainer components;
      private PictureBox pictureBox_Load;

      [MethodImpl(MethodImplOptions.NoInlining)]
      public LoadForm() {
         BackColor = Color.White;
         // Making white the transparency key lets white areas of the form and of the image show
         // what lies behind the window.
         TransparencyKey = Color.White;
         AutoSize = true;
         StartPosition = FormStartPosition.CenterScreen;
         InitializeComponent();
         ControlBox = false;
         FormBorderStyle = FormBorderStyle.None;
         MaximizeBox = false;
         MinimizeBox = false;
         ShowIcon = false;
         ShowInTaskbar = false;
         pictureBox_Load.Image = Properties.Resources.Loading_image;
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      protected override void Dispose(bool disposing) {
         if (disposing && components != null)
            components.Dispose();
         base.Dispose(disposing);
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      private void InitializeComponent() {
         pictureBox_Load = new PictureBox();
         ((System.ComponentModel.ISupportInitialize)pictureBox_Load).BeginInit();
         SuspendLayout();
         pictureBox_Load.BackColor = Color.Transparent;
         pictureBox_Load.Dock = DockStyle.Fill;
         pictureBox_Load.Location = new Point(0, 0);
         pictureBox_Load.Name = "pictureBox_Load";
         pictureBox_Load.Size = new Size(211, 124);
         pictureBox_Load.SizeMode = PictureBoxSizeMode.CenterImage;
         pictureBox_Load.TabIndex = 0;
         pictureBox_Load.TabStop = false;
         AutoScaleDimensions = new SizeF(6f, 12f);
         AutoScaleMode = AutoScaleMode.Font;
         AutoSize = true;
         ClientSize = new Size(211, 124);
         Controls.Add(pictureBox_Load);
         Name = "LoadForm";
         RightToLeft = RightToLeft.No;
         Text = "Loading";
         ((System.ComponentModel.ISupportInitialize)pictureBox_Load).EndInit();
         ResumeLayout(false);
      }
   }
}
