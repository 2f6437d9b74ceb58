/*
 * Drives the login dialog: it keeps the typed login and password, checks that both are filled,
 * asks CPoolLogin for a verdict, and shows an error text when the login fails. A successful login
 * loads the matching worker into GDeclare.GWorkerLogined and closes the dialog. Cancel only raises
 * OnCancel and leaves closing to its subscriber. Any edit of the login or password hides a
 * previous error message.
 */
using Teltatro.Pool.DBPool;
using Teltatro.Gui.ViewModel.FormControls;
using Teltatro.Gui.ViewModel.MsgBoxs;
using Teltatro.Globals;
using System;
using System.Windows;
using System.Windows.Input;
using CoreWpf.Commands;

namespace Teltatro.Gui.ViewModel.Dialogs.Logins
{
    public class LoginVm : MsgVm
    {
        #region Events

        public event EventHandler OnCancel;

        #endregion Events

        #region Fields

        private string _TextLogin;
        private string _TextPassword;
        private string _TextWrongLoginMessage;
        private Visibility _VisibleWrongLoginMessage;
        private DelegateCommand<object> _mOkCommand;
        private DelegateCommand<object> _mCancelCommand;

        #endregion Fields

        #region Constructors

        public LoginVm(WorkManagementVm parentContent)
        {
            TitleDialog = "Логин";

            // Assigning through the setters rather than the fields raises PropertyChanged for the
            // initial empty values and hides the error line.
            TextPassword = string.Empty;
            TextLogin = string.Empty;
            TextWrongLoginMessage = string.Empty;
            VisibleWrongLoginMessage = Visibility.Hidden;
        }

        #endregion Constructors

        #region  Properties

        public string TextLogin
        {
            get => _TextLogin;
            set
            {
                // Because every edit clears the message, an error stays visible only until the
                // user changes either field.
                TextWrongLoginMessage = string.Empty;
                VisibleWrongLoginMessage = Visibility.Hidden;
                _TextLogin = value;
                OnPropertyChanged("TextLogin");
            }
        }

        public string TextPassword
        {
            get => _TextPassword;
            set
            {
                TextWrongLoginMessage = string.Empty;
                VisibleWrongLoginMessage = Visibility.Hidden;
                _TextPassword = value;
                OnPropertyChanged("TextPassword");
            }
        }

        public Visibility VisibleWrongLoginMessage
        {
            get => _VisibleWrongLoginMessage;
            set
            {
                _VisibleWrongLoginMessage = value;
                OnPropertyChanged("VisibleWrongLoginMessage");
            }
        }

        public string TextWrongLoginMessage
        {
            get => _TextWrongLoginMessage;
            set
            {
                _TextWrongLoginMessage = value;
                OnPropertyChanged("TextWrongLoginMessage");
            }
        }

        #endregion  Properties

        #region Commands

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
            if (CheckLogin())
            {
                // CheckLogin returns an int code: -1 means the account is deactivated, 0 means a
                // wrong login or password, and a positive value is the worker's id.
                int loginResult = new CPoolLogin().CheckLogin(_TextLogin, _TextPassword);
                switch (loginResult) {
                    case -1:
                        TextWrongLoginMessage = "Акаунт деактивирован. Обратитесь к администратору.";
                        VisibleWrongLoginMessage = Visibility.Visible;
                        break;
                    case 0:
                        TextWrongLoginMessage = "Неверный логин или пароль.";
                        VisibleWrongLoginMessage = Visibility.Visible;
                        break;
                    default:
                        // Codes below -1 also land here but fail this test, so the dialog stays
                        // open and no message is shown. For example, 42 loads worker 42 and closes
                        // the dialog.
                        if (loginResult > 0)
                        {
                            GDeclare.GWorkerLogined = new CPoolWorkers().GetItemById<Shared.CWorker>(loginResult);
                            Close();
                        }
                        break;
                }
            }
        }

        private bool CheckLogin()
        {
            // A null or empty login or password shows the enter-login-and-password message and
            // stops OkExecute before any pool query.
            if (string.IsNullOrEmpty(_TextLogin) || string.IsNullOrEmpty(_TextPassword))
            {
                TextWrongLoginMessage = "Введите 'Логин' и 'Пароль'.";
                VisibleWrongLoginMessage = Visibility.Visible;
                return false;
            }

            return true;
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
            // Passes null instead of EventArgs.Empty; the dialog itself is not closed here.
            if (this.OnCancel != null)
                this.OnCancel(this, null);
        }

        #endregion Commands

        #region  Properties

        /// <summary>
        /// The version is read from the assembly on every get. The setter discards its value and
        /// only raises PropertyChanged.
        /// </summary>
        public string TextVersion
        {
            get => Teltatro.Gui.Helpers.CAssemblyInfoHelper.GetAttribute(Teltatro.Gui.Helpers.cTypAttr.VersionAttribute);
            set => OnPropertyChanged("TextVersion");
        }

        #endregion  Properties
    }
}
