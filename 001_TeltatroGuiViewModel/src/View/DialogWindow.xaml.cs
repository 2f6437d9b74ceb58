using System.Windows;

namespace Teltatro.Gui.View
{
    /// <summary>
    /// The modal window WindowsDialogManagerVm opens for a dialog model.
    /// </summary>
    public partial class DialogWindow : Window
    {
        public DialogWindow()
        {
            InitializeComponent();
        }
    }
}
