using System.Windows;
using Teltatro.Gui.View;
using Teltatro.Gui.ViewModel.MsgBoxs;

namespace Teltatro.Gui.ViewModel.Windows
{
    /// <summary>
    /// Shows a dialog model in a modal window of its own; the model closes it through its
    /// ParentWinContainer.
    /// </summary>
    public class WindowsDialogManagerVm : SteuerElementBase
    {
        private readonly MsgVm _mDialogContent;
        private DialogWindow _mWindow;

        public WindowsDialogManagerVm(MsgVm dialogContent)
        {
            _mDialogContent = dialogContent;
            _mDialogContent.ParentWinContainer = this;
        }

        /// <summary>
        /// Opens the window, titled by the model's TitleDialog and showing the model through its
        /// DataTemplate, and returns when it is closed.
        /// </summary>
        public void ShowModal()
        {
            _mWindow = new DialogWindow { DataContext = _mDialogContent };
            // The owner must be a window already on screen: not this one, which becomes the
            // application's MainWindow when it is the first window (the login).
            Window owner = Application.Current?.MainWindow;
            if (owner != null && owner != _mWindow && owner.IsVisible)
            {
                _mWindow.Owner = owner;
                _mWindow.ShowInTaskbar = false;
            }
            _mWindow.ShowDialog();
        }

        public void Close()
        {
            _mWindow?.Close();
        }
    }
}
