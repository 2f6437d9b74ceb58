/*
 * Backs the About box. It shows the assembly title and version, read fresh from assembly metadata
 * on each get, and its OK command closes the dialog.
 */
using Teltatro.Gui.Helpers;
using Teltatro.Gui.ViewModel.FormControls;
using Teltatro.Gui.ViewModel.MsgBoxs;
using CoreWpf.Commands;
using System.Windows.Input;

namespace Teltatro.Gui.ViewModel.Dialogs.MsgBoxs
{
    public class AboutVm : MsgVm
    {
        #region Fields

        private DelegateCommand<object> _mOkCommand;

        #endregion Fields

        #region Constructors

        public AboutVm(WorkManagementVm parentContent)
        {
        }

        #endregion Constructors

        #region  Properties

        /// <summary>
        /// The setter ignores its value and only raises PropertyChanged, which makes the view read
        /// the getter again and pick up the current metadata.
        /// </summary>
        public string TextPrincipal
        {
            get => CAssemblyInfoHelper.GetAttribute(cTypAttr.TitleAttribute);
            set => OnPropertyChanged("TextPrincipal");
        }

        public string TextVersion
        {
            get => CAssemblyInfoHelper.GetAttribute(cTypAttr.VersionAttribute);
            set => OnPropertyChanged("TextVersion");
        }

        #endregion  Properties

        #region Commands

        /// <summary>
        /// Built once on first access and reused afterwards. OkCanExecute returns true, so OK is
        /// always enabled.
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
            Close();
        }

        #endregion Commands
    }
}
