namespace Teltatro.Gui.ViewModel.Dialogs.MsgBoxs
{
    /// <summary>
    /// What WinInputTextVm asks for.
    /// </summary>
    public enum TypeMsgVm
    {
        RenameDirectory,
        AddedDirectory
    }
}
