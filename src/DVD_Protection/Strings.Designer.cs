using System.Globalization;
using System.Resources;
using System.Runtime.CompilerServices;

namespace DVD_Protection {
   /// <summary>
   /// The program's texts (Strings.resx), under the resource name "Strings" that LayerBreakForm's
   /// ResourceManager also uses.
   /// </summary>
   internal class Strings {
      private static ResourceManager resourceMan;
      private static CultureInfo resourceCulture;

      internal static ResourceManager ResourceManager {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get {
            if (resourceMan == null)
               resourceMan = new ResourceManager("Strings", typeof(Strings).Assembly);
            return resourceMan;
         }
      }

      internal static CultureInfo Culture {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return resourceCulture; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { resourceCulture = value; }
      }

      internal static string LB_OnlyNum {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return ResourceManager.GetString("LB_OnlyNum", resourceCulture); }
      }

      internal static string LB_ZeroNotAllowed {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return ResourceManager.GetString("LB_ZeroNotAllowed", resourceCulture); }
      }

      internal static string LB_InputNumberTooLong {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return ResourceManager.GetString("LB_InputNumberTooLong", resourceCulture); }
      }

      internal static string LB_InputNumberTooLarge {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return ResourceManager.GetString("LB_InputNumberTooLarge", resourceCulture); }
      }
   }
}
