// Stands in for Support.StringTable, the string table the program's protector builds in: the
// program hides its own strings behind these numbers, and their text is not in the repository.
// It decodes nothing: a lookup gives back the number it is given, as text, and a state question
// is answered false.
namespace Support
{
    internal static class StringTable
    {
        public static string Get(int id)
        {
            return id.ToString();
        }

        public static string GetString(int id)
        {
            return id.ToString();
        }

        public static string eh1msj65w(int id)
        {
            return id.ToString();
        }

        public static bool e9hbgLJxU(int id)
        {
            return false;
        }

        public static bool CheckState(int id)
        {
            return false;
        }
    }
}
