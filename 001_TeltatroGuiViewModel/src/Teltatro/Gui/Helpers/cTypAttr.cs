namespace Teltatro.Gui.Helpers
{
    /// <summary>
    /// What CAssemblyInfoHelper.GetAttribute reads from the program's assembly.
    /// </summary>
    public enum cTypAttr
    {
        VersionAttribute,
        TitleAttribute,
        ExecPath
    }
}
