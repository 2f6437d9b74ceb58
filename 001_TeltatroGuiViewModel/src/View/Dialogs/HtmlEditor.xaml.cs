using System.Windows;

namespace Teltatro.Gui.View.Dialogs
{
    /// <summary>
    /// Edits an HTML body as text; HtmlEditorVm (its DataContext) closes it on OK or Cancel.
    /// </summary>
    public partial class HtmlEditor : Window
    {
        public HtmlEditor()
        {
            InitializeComponent();
        }
    }
}
