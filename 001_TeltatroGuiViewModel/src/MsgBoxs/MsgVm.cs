/*
 * Base view model for message dialogs. It keeps the hosting dialog window view model and a
 * bindable title. The OK command raises OnCloseWithOk with the command parameter and then closes
 * the host window.
 */
using System;
using System.Windows;
using System.Windows.Input;
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.Windows;

namespace Teltatro.Gui.ViewModel.MsgBoxs
{
    public class MsgVm : SteuerElementBase
    {

        #region Event Definitions

        public event EventHandler<object> OnCloseWithOk;

        #endregion


        # region Private Declarations

        /// <summary>
        /// Set by whoever hosts the dialog; while it is null, Close does nothing.
        /// </summary>
        private WindowsDialogManagerVm _mParentWinContainer = null;
        private String _mTitleDialog;

        #endregion

        #region Commands
        private DelegateCommand<object> _mOkCommand;
        #endregion

        #region Constructors

        public MsgVm()
        {
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Parent Windows Object
        /// </summary>
        public WindowsDialogManagerVm ParentWinContainer
        {
            get { return this._mParentWinContainer; }
            set { this._mParentWinContainer = value; }
        }

        /// <summary>
        /// Derived classes may override this; the base version only asks the host container to
        /// close.
        /// </summary>
        public virtual void Close()
        {
            this._mParentWinContainer?.Close();
        }

        public String TitleDialog
        {
            get { return _mTitleDialog; }
            set
            {
                this._mTitleDialog = value;
                this.OnPropertyChanged("TitleDialog");
            }
        }

        #endregion

        #region Commands

        /// <summary>
        /// Ok Command
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                if (_mOkCommand == null)
                {
                    _mOkCommand = new DelegateCommand<object>(this.OkExecute, this.OkCanExecute);
                }
                return _mOkCommand;
            }
        }

        private bool OkCanExecute(object obj)
        {
            return true;
        }

        private void OkExecute(object obj)
        {
            // Handlers run before the window closes, so they still see the dialog's state. The
            // close happens even when no handler is attached.
            this.OnCloseWithOk?.Invoke(this, obj);
            this.Close();
        }
        #endregion

    }
}
