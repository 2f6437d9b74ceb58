/*
 * Hosts a file manager view model and forwards the panel's toolbar commands to it. Each call to
 * ViewContentInitialize builds a new FilesManagerVm and replaces the previous one, so selecting
 * the node again starts the file view afresh. All five commands are created lazily on first read
 * and report themselves as always enabled. The delete, add and edit commands act through the
 * current manager and do nothing while it is null, and reload works by reassigning the manager's
 * tab index.
 */
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.FormControls.Files;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Pool.DBPool;
using System.Windows;
using System.Windows.Input;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    public class WorkPanelFilesVm : WorkPanelVm
    {
        private FilesManagerVm _ControlFileManagerVm;

        public WorkPanelFilesVm(WorkManagementVm parentContent) : base(parentContent)
        {
        }

        public override void ViewContentInitialize(NodeVm node)
        {
            // The setter ignores this value and only raises a change notification; the getter
            // returns an empty string in every case, so the bound count always reads empty.
            ListItemsCount                          = string.Empty;
            // The node argument is not read; a new manager is created on every initialization, and
            // the view is notified through the property.
            ControlFileManagerVm                    = new FilesManagerVm();
        }

        public string ListItemsCount
        {
            get { return string.Empty; }
            set
            {
                OnPropertyChanged("ListItemsCount");
            }
        }

        public FilesManagerVm ControlFileManagerVm
        {
            get { return _ControlFileManagerVm; }
            set
            {
                _ControlFileManagerVm               = value;
                OnPropertyChanged("ControlFileManagerVm");
            }
        }

        private DelegateCommand<object>?                        _mItemDelete;
        public ICommand? ItemDeleteCommand
        {
            get
            {
                // The ??= creates the command on first access and hands the same instance to every
                // later binding.
                return _mItemDelete ??= new DelegateCommand<object>(ItemDeleteExecute, ItemDeleteCanExecute);
            }
        }
        bool ItemDeleteCanExecute(object obj)
        {
            return true; 
        }
        void ItemDeleteExecute(object obj)
        {
            _ControlFileManagerVm?.ItemDeleteCommand.Execute(obj);
        }

        private DelegateCommand<object>?                        _mItemAddDir;
        public ICommand? ItemAddDirCommand
        {
            get
            {
                return _mItemAddDir ??= new DelegateCommand<object>(ItemAddDirExecute, ItemAddDirCanExecute);
            }
        }
        bool ItemAddDirCanExecute(object obj)
        {
            return true; 
        }
        void ItemAddDirExecute(object obj)
        {
            // Adding a directory goes through the command of the manager's selected node rather
            // than the manager itself, so nothing happens when no node is selected.
            _ControlFileManagerVm?.SelectedNode?.RMenuDirAddCommand.Execute(obj);
        }

        private DelegateCommand<object>?                        _mItemAddFiles;
        public ICommand? ItemAddFilesCommand
        {
            get
            {
                return _mItemAddFiles ??= new DelegateCommand<object>(ItemAddFilesExecute, ItemAddFilesCanExecute);
            }
        }
        bool ItemAddFilesCanExecute(object obj)
        {
            return true; 
        }
        void ItemAddFilesExecute(object obj)
        {
            _ControlFileManagerVm?.ItemAddCommand.Execute(obj);
        }

        private DelegateCommand<object>?                        _mItemEdit;
        public ICommand? ItemEditCommand
        {
            get
            {
                return _mItemEdit ??= new DelegateCommand<object>(ItemEditExecute, ItemEditCanExecute);
            }
        }
        bool ItemEditCanExecute(object obj)
        {
            return true; 
        }
        void ItemEditExecute(object obj)
        {
            _ControlFileManagerVm?.ItemEditCommand.Execute(obj);
        }

        private DelegateCommand<object>?                        _mReloadView;
        public ICommand? ReloadViewCommand
        {
            get
            {
                return _mReloadView ??= new DelegateCommand<object>(ReloadViewExecute, ReloadViewCanExecute);
            }
        }
        bool ReloadViewCanExecute(object obj)
        {
            return true;
        }
        void ReloadViewExecute(object obj)
        {
            // Assigning the current index to itself makes the SelectedTabIndex setter run again
            // with the same value; any reload comes from what that setter does.
            _ControlFileManagerVm.SelectedTabIndex  = _ControlFileManagerVm.SelectedTabIndex;
        }

    }
}
