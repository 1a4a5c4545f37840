using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Resources;
using System.Runtime.CompilerServices;

namespace DVD_Protection.Properties {
   /// <summary>
   /// The program's pictures (Properties/Resources.resx), kept there as base64 PNG text so that
   /// they build as plain string resources.
   /// </summary>
   internal class Resources {
      private static ResourceManager resourceMan;
      private static CultureInfo resourceCulture;

      internal static ResourceManager ResourceManager {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get {
            if (resourceMan == null)
               resourceMan = new ResourceManager("DVD_Protection.Properties.Resources", typeof(Resources).Assembly);
            return resourceMan;
         }
      }

      internal static CultureInfo Culture {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return resourceCulture; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { resourceCulture = value; }
      }

      internal static Bitmap disc_icon {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return GetBitmap("disc_icon"); }
      }

      internal static Bitmap Loading_image {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return GetBitmap("Loading_image"); }
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      private static Bitmap GetBitmap(string name) {
         return new Bitmap(new MemoryStream(Convert.FromBase64String(ResourceManager.GetString(name, resourceCulture))));
      }
   }
}
