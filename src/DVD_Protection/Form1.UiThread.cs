/*
 * Writes status text to the form's label2 with an info background: one method shows the
 * initializing message, and a nested context writes a result and total into it through its Owner
 * form. Delegate types taking an int, a string or nothing are also declared.
 */
using System.Windows.Forms;
using Ionic.Zip;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Runtime.CompilerServices;
using System.Management;

namespace DVD_Protection
{
    public partial class Form1 : Form
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SetInitializingStatus()
        {
            label2.Text = LanguageString.Message_Initializing;
            label2.BackColor = System.Drawing.SystemColors.Info;

        }

        private sealed class DongleRunContext
        {
            public int result;
            public int total;
            public Form1 Owner;

            [MethodImpl(MethodImplOptions.NoInlining)]
            public void UpdateLabel()
            {
                // Pads result right and total left to five characters, so 3 and 12 become "3    "
                // and "   12"; longer numbers are kept whole.
                Owner.label2.Text = result.ToString().PadRight(5) + Support.StringTable.eh1msj65w(108322) + total.ToString().PadLeft(5);
                Owner.label2.BackColor = System.Drawing.SystemColors.Info;
            }
        }

        private delegate void InvokeUpdateState(int state);
        private delegate void InvokeUpdateState_abort();
        private delegate void InvokeUpdateState_enable(string state);
        private delegate void InvokeUpdateState_enable_Minus(string state);
    }
}
