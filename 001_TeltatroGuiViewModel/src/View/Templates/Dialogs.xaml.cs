using System.Windows;
using System.Windows.Controls;
using Teltatro.Gui.ViewModel.Dialogs.Logins;

namespace Teltatro.Gui.View.Templates
{
    /// <summary>
    /// Templates of the dialog models; PasswordBox.Password can't be bound, so its text is handed
    /// to LoginVm here.
    /// </summary>
    public partial class DialogTemplates : ResourceDictionary
    {
        private void OnPasswordChanged(object sender, RoutedEventArgs e)
        {
            var box = (PasswordBox)sender;
            ((LoginVm)box.DataContext).TextPassword = box.Password;
        }
    }
}
