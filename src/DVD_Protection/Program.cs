using System;
using System.Windows.Forms;

namespace DVD_Protection
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.Run(new Form1());
        }
    }
}
