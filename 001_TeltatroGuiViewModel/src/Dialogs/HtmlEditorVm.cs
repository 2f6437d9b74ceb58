/*
 * Backs an HTML editing dialog around one string, BodyView, which the view edits. OK raises
 * OnCloseWithOk with the current body and then closes the window given to the constructor; Cancel
 * only closes it, so subscribers hear only of confirmed edits.
 */
using System;
using System.Windows.Input;
using Teltatro.Gui.View.Dialogs;
using Teltatro.Gui.ViewModel.Dialogs;

namespace Teltatro.Gui.ViewModel.Dialogs {
    public class HtmlEditorVm : BaseItemVm {
        private string m_body;
        private HtmlEditor m_WinHtmlEditor;

        public event EventHandler<string> OnCloseWithOk;

        /// <summary>
        /// The window reference is kept so both commands can close it.
        /// </summary>
        public HtmlEditorVm(HtmlEditor WinHtmlEditor) {
            m_WinHtmlEditor = WinHtmlEditor;
        }

        public string BodyView {
            get => m_body;
            set {
                m_body = value;
                OnPropertyChanged(nameof(BodyView));
            }
        }

        #region COMMAND OkCommand

        private ICommand _mOkCommand;
        public ICommand OkCommand {
            get {
                if(_mOkCommand == null)
                    _mOkCommand = new CoreWpf.Commands.DelegateCommand<object>(OkExecute, OkCanExecute);
                return _mOkCommand;
            }
        }

        private bool OkCanExecute(object obj) {
            return true;
        }

        private void OkExecute(object obj) {
            // The event is raised before Close, so handlers run while the window is still open.
            OnCloseWithOk?.Invoke(this, this.BodyView);
            m_WinHtmlEditor.Close();
        }

        #endregion

        #region COMMAND CancelCommand
        private ICommand _mCancelCommand;
        public ICommand CancelCommand {
            get {
                if(_mCancelCommand == null)
                    _mCancelCommand = new CoreWpf.Commands.DelegateCommand<object>(CancelExecute, CancelCanExecute);
                return _mCancelCommand;
            }
        }

        private bool CancelCanExecute(object obj) {
            return true;
        }

        private void CancelExecute(object obj) {
            m_WinHtmlEditor.Close();
        }
        #endregion
    }
}
