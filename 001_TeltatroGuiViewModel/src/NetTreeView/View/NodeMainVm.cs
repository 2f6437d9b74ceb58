/*
 * Root tree node whose one command asks the owning WorkTreeVm to rebuild the tree view. It keeps
 * that owner from construction, sets a fixed icon and caption, and creates the command on first
 * read; the command can always execute.
 */
using System.Windows.Input;
using CoreWpf.Commands;
using CoreWpf.Converters;
using Teltatro.Gui.ViewModel.FormControls;

namespace Teltatro.Gui.ViewModel.NetTreeView.View
{
    public class NodeMainVm : NodeVm
    {
        private WorkTreeVm _parentContent;

        private DelegateCommand<object> _mRefreshTreeCommand;

        public NodeMainVm(WorkTreeVm parentContent)
        {
            this._parentContent = parentContent;
            this.Icon = EPanelType.NewUser;
            this.Caption = "Система";
        }

        #region RefreshTreeCommand


        public ICommand RefreshTreeCommand
        {
            get
            {
                if (_mRefreshTreeCommand == null)
                {
                    _mRefreshTreeCommand =
                        new DelegateCommand<object>(this.RefreshTreeServerExecute, this.RefreshTreeServerCanExecute);
                }
                return _mRefreshTreeCommand;
            }
        }

        private bool RefreshTreeServerCanExecute(object obj)
        {
            return true;
        }

        private void RefreshTreeServerExecute(object obj)
        {
           // Passes true to RefreshTreeView. The owner is stored unchecked by the constructor, so
           // it must not be null.
           _parentContent.RefreshTreeView(true);
        }

        #endregion
    }
}
