/*
 * Backs a file-picking dialog that hosts a FilesManagerVm and offers OK and Cancel commands. OK
 * hands the manager's selected item to OnCloseWithOk subscribers and then closes the dialog.
 * Cancel only closes it, so subscribers hear nothing.
 */
using Teltatro.Gui.ViewModel.FormControls.Files;
using Teltatro.Gui.ViewModel.MsgBoxs;
using CoreWpf.Commands;
using System;
using System.Windows.Input;

namespace Teltatro.Gui.ViewModel.Dialogs.Files
{
    public class FilesSelecterVm : MsgVm
    {
        #region Fields

        private FilesManagerVm _ControlFileManagerVm;
        private DelegateCommand<object> _mOkCommand;
        private DelegateCommand<object> _mCancelCommand;

        #endregion Fields

        #region Events

        /// <summary>
        /// The object argument is the file manager's SelectedItem at the moment OK is pressed.
        /// </summary>
        public event EventHandler<object> OnCloseWithOk;

        #endregion Events

        #region Constructors

        public FilesSelecterVm()
        {
            ControlFileManagerVm = new FilesManagerVm();
        }

        #endregion Constructors

        #region  Properties

        public FilesManagerVm ControlFileManagerVm
        {
            get => _ControlFileManagerVm;
            set
            {
                _ControlFileManagerVm = value;
                OnPropertyChanged("ControlFileManagerVm");
            }
        }

        #endregion  Properties

        #region Commands

        /// <summary>
        /// Created on first access and cached, so the view always binds to the same command
        /// instance. OkCanExecute returns true, so the button is never disabled.
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                if (_mOkCommand == null)
                    _mOkCommand = new DelegateCommand<object>(OkExecute, OkCanExecute);
                return _mOkCommand;
            }
        }

        private bool OkCanExecute(object obj)
        {
            return true;
        }

        private void OkExecute(object obj)
        {
            // The event fires before Close, so handlers still see the dialog's state. With no
            // subscriber, the selection is simply dropped.
            if (this.OnCloseWithOk != null)
                this.OnCloseWithOk(this, _ControlFileManagerVm.SelectedItem);

            Close();
        }

        public ICommand CancelCommand
        {
            get
            {
                if (_mCancelCommand == null)
                    _mCancelCommand = new DelegateCommand<object>(CancelExecute, CancelCanExecute);
                return _mCancelCommand;
            }
        }

        private bool CancelCanExecute(object obj)
        {
            return true;
        }

        private void CancelExecute(object obj)
        {
            Close();
        }

        #endregion Commands
    }
}
