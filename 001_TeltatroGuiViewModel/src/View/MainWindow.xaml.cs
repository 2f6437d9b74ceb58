using System.Windows;

namespace Teltatro.Gui.View
{
    /// <summary>
    /// The main window; App sets a MainWindowVm as its DataContext.
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }
    }
}
