/*
 * Gives the item dialogs a shared Cancel command on top of MsgVm. The command simply closes the
 * dialog, so derived view models only add their own OK logic.
 */
using System;
using System.Windows.Input;
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.MsgBoxs;

namespace Teltatro.Gui.ViewModel.Dialogs
{
    public class BaseItemVm : MsgVm
    {
        public BaseItemVm()
        {
        }

        #region COMMANDS
        private CoreWpf.Commands.DelegateCommand<object> _mCancelCommand = null;
        public ICommand CancelCommand
        {
            get
            {
                if (_mCancelCommand == null)
                    _mCancelCommand = new CoreWpf.Commands.DelegateCommand<object>(CancelExecute, CancelCanExecute);
                return _mCancelCommand;
            }
        }
        private Boolean CancelCanExecute(object obj)
        {
            return true;
        }
        /// <summary>
        /// Closes without saving. Any edits remain only in the loaded objects.
        /// </summary>
        private void CancelExecute(object obj)
        {
            Close();
        }
        #endregion
    }
}
