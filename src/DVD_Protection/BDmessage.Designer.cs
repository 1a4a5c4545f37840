using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Resources;

namespace DVD_Protection
{
    partial class BDmessage
    {
        private System.ComponentModel.IContainer components = null;

        protected System.Windows.Forms.CheckBox chk_dontaskagain;
        protected System.Windows.Forms.Button btn_OK;
        protected System.Windows.Forms.Label label_message;
        protected System.Windows.Forms.Button btn_cancel;
        protected System.Windows.Forms.Button btn_half;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.chk_dontaskagain = new System.Windows.Forms.CheckBox();
            this.btn_OK = new System.Windows.Forms.Button();
            this.label_message = new System.Windows.Forms.Label();
            this.btn_cancel = new System.Windows.Forms.Button();
            this.btn_half = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // chk_dontaskagain
            // 
            this.chk_dontaskagain.AutoSize = true;
            this.chk_dontaskagain.Location = new System.Drawing.Point(12, 142);
            this.chk_dontaskagain.Name = "chk_dontaskagain";
            this.chk_dontaskagain.Size = new System.Drawing.Size(107, 16);
            this.chk_dontaskagain.TabIndex = 0;
            this.chk_dontaskagain.Text = "Älä enää kysy";
            this.chk_dontaskagain.UseVisualStyleBackColor = true;
            // 
            // btn_OK
            // 
            this.btn_OK.Location = new System.Drawing.Point(253, 114);
            this.btn_OK.Name = "btn_OK";
            this.btn_OK.Size = new System.Drawing.Size(75, 23);
            this.btn_OK.TabIndex = 1;
            this.btn_OK.Text = "OK";
            this.btn_OK.UseVisualStyleBackColor = true;
            this.btn_OK.Click += new System.EventHandler(this.btn_OK_Click);
            // 
            // label_message
            // 
            this.label_message.AutoSize = true;
            this.label_message.Location = new System.Drawing.Point(34, 22);
            this.label_message.Name = "label_message";
            this.label_message.Size = new System.Drawing.Size(33, 12);
            this.label_message.TabIndex = 2;
            this.label_message.Text = "Sisältö";
            // 
            // btn_cancel
            // 
            this.btn_cancel.Location = new System.Drawing.Point(351, 114);
            this.btn_cancel.Name = "btn_cancel";
            this.btn_cancel.Size = new System.Drawing.Size(75, 23);
            this.btn_cancel.TabIndex = 3;
            this.btn_cancel.Text = "Peruuta";
            this.btn_cancel.UseVisualStyleBackColor = true;
            this.btn_cancel.Click += new System.EventHandler(this.btn_cancel_Click);
            // 
            // btn_half
            // 
            this.btn_half.Location = new System.Drawing.Point(156, 114);
            this.btn_half.Name = "btn_half";
            this.btn_half.Size = new System.Drawing.Size(75, 23);
            this.btn_half.TabIndex = 4;
            this.btn_half.Text = "Puolija";
            this.btn_half.UseVisualStyleBackColor = true;
            this.btn_half.Click += new System.EventHandler(this.btn_half_Click);
            // 
            // BDmessage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(438, 170);
            this.Controls.Add(this.btn_half);
            this.Controls.Add(this.btn_cancel);
            this.Controls.Add(this.label_message);
            this.Controls.Add(this.btn_OK);
            this.Controls.Add(this.chk_dontaskagain);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "BDmessage";
            this.Text = "Jälkityöohjeet";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
