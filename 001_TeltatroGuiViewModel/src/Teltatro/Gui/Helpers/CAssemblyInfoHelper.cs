/*
 * Returns one piece of assembly metadata, the version, title or file location, chosen by a
 * cTypAttr value. Any other value yields an empty string.
 */
using System.Reflection;

namespace Teltatro.Gui.Helpers
{
    public static class CAssemblyInfoHelper
    {
        public static string GetAttribute(cTypAttr typ)
        {
            Assembly assembly = Assembly.GetExecutingAssembly();
            string attribute = string.Empty;
            switch (typ)
            {
                case cTypAttr.VersionAttribute:
                    attribute = typeof(CAssemblyInfoHelper).Assembly.GetName().Version.ToString();
                    break;

                case cTypAttr.TitleAttribute:
                    // Without an AssemblyTitleAttribute the cast gives null, and reading Title
                    // then throws NullReferenceException.
                    attribute = ((AssemblyTitleAttribute)System.Attribute.GetCustomAttribute(assembly, typeof(AssemblyTitleAttribute))).Title;
                    break;

                case cTypAttr.ExecPath:
                    attribute = Assembly.GetExecutingAssembly().Location;
                    break;
            }

            return attribute;
        }
    }
}
