using System.Resources;

namespace DVD_Protection
{
    /// <summary>
    /// The progress and step labels, read from the program's string resources under their own names.
    /// </summary>
    internal static class Language
    {
        private static ResourceManager resourceManager = new ResourceManager("Strings", typeof(Language).Assembly);

        public static string Label_prepare
        {
            get { return resourceManager.GetString("Label_prepare"); }
        }

        public static string Label_build_crypto
        {
            get { return resourceManager.GetString("Label_build_crypto"); }
        }

        public static string Label_Exit_by_User
        {
            get { return resourceManager.GetString("Label_Exit_by_User"); }
        }

        public static string Label_finish
        {
            get { return resourceManager.GetString("Label_finish"); }
        }

        public static string Label_aborted
        {
            get { return resourceManager.GetString("Label_aborted"); }
        }

        public static string Label_source
        {
            get { return resourceManager.GetString("Label_source"); }
        }

        public static string Label_Destination
        {
            get { return resourceManager.GetString("Label_Destination"); }
        }

        public static string Label_open_src
        {
            get { return resourceManager.GetString("Label_open_src"); }
        }
    }
}
