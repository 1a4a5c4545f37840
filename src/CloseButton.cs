using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

internal class CloseButton {
   private const int SC_CLOSE = 61536;
   private const int MF_GRAYED = 1;

   [MethodImpl(MethodImplOptions.NoInlining)]
   public static void EnableDisable(Form form, bool isEnable) {
      // When isEnable is true, GetSystemMenu restores the default window menu, which brings close
      // back; when false, it returns the current menu, whose close item is greyed.
      EnableMenuItem(GetSystemMenu(form.Handle, isEnable), SC_CLOSE, MF_GRAYED);
   }

   [DllImport("user32.dll", EntryPoint = "GetSystemMenu", CharSet = CharSet.Ansi)]
   private static extern IntPtr GetSystemMenu(IntPtr hWnd, bool bRevert);

   [DllImport("user32.dll", EntryPoint = "EnableMenuItem", CharSet = CharSet.Ansi)]
   private static extern int EnableMenuItem(IntPtr hMenu, int wIDEnableItem, int wEnable);

   [MethodImpl(MethodImplOptions.NoInlining)]
   public CloseButton() {
   }
}
