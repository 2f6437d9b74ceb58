/*
 * Shows the sales read from a CPoolSellings pool and lets the user edit, delete or add them,
 * following the same pattern as the products panel. The list and selection are nullable properties
 * that raise change notifications. Each successful add or delete, and each edit closed with OK,
 * reads the whole list again and clears the selection. Editing opens a modal SellingItemVm dialog
 * for the selected sale's Id. Commands are built on first read and cached.
 */
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.Dialogs;
using Teltatro.Gui.ViewModel.MsgBoxs;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Pool.DBPool;
using Teltatro.Shared;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    public class WorkPanelSellingsVm : WorkPanelVm
    {
        /// <summary>
        /// A single pool instance is shared by every read, add and delete in this panel.
        /// </summary>
        private CPoolSellings               _serviceSellings = new CPoolSellings();
        private List<CSelling>?             _listItems;
        private CSelling?                   _selectedItem;
        public WorkPanelSellingsVm(WorkManagementVm parentContent) : base(parentContent)
        {
        }

        /// <summary>
        /// Reloads the list and clears the selection through the properties, so the view is
        /// notified of both.
        /// </summary>
        public override void ViewContentInitialize(NodeVm node)
        {
            ListItems                                       = _serviceSellings.GetItems<CSelling>();
            SelectedItem                                    = null;
        }

        public List<CSelling>? ListItems
        {
            get { return _listItems; }
            set
            {
                _listItems                                  = value;
                OnPropertyChanged("ListItems");
            }
        }

        public CSelling? SelectedItem
        {
            get { return _selectedItem; }
            set
            {
                _selectedItem                               = value;
                OnPropertyChanged("SelectedItem");
            }
        }

        private DelegateCommand<object>?                        _mOpenEditDialog;
        public ICommand? OpenEditDialog
        {
            get 
            {
                return _mOpenEditDialog ??= new DelegateCommand<object>(OkExecute, OkCanExecute);
            }
        }

        bool OkCanExecute(object obj)
        {
            return true;
        }

        void OkExecute(object obj)
        {
            // The backing field is read directly here; with nothing selected the command does
            // nothing.
            if (_selectedItem != null)
            {
                var itemForm                                = new SellingItemVm(_selectedItem.Id);
                var windowItemForm                          = new WindowsDialogManagerVm(itemForm);
                // The handler is subscribed before ShowModal, so the refresh is in place when the
                // dialog closes with OK.
                itemForm.OnCloseWithOk                      += OnCloseItemForm;
                windowItemForm.ShowModal();
            }
        }
        /// <summary>
        /// Runs only on an OK close: it replaces the list with a fresh read and leaves nothing
        /// selected.
        /// </summary>
        void OnCloseItemForm(object? sender, object? e)
        {
            ListItems                                       = _serviceSellings.GetItems<CSelling>();
            SelectedItem                                    = null;
        }

        private DelegateCommand<object>?                        _mItemDelete;
        public ICommand? ItemDeleteCommand
        {
            get
            {
                return _mItemDelete ??= new DelegateCommand<object>(ItemDeleteExecute, ItemDeleteCanExecute);
            }
        }
        bool ItemDeleteCanExecute(object obj)
        {
            // The ! only silences the nullable warning; the check assumes ViewContentInitialize
            // has already filled ListItems. Delete is enabled while at least one sale is listed.
            return ListItems!.Count > 0;
        }
        void ItemDeleteExecute(object obj)
        {
            // With no selection an error box is shown, and the method returns before any
            // confirmation.
            if (SelectedItem == null)
            {
                MessageBox.Show("Выберите продажу, для удаление!", "ошибка", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            // The confirmation names the sale by its CustomerName; any answer but OK leaves the
            // data as it is.
            if (MessageBox.Show("Вы действительно хотите удалить данные о '" + SelectedItem.CustomerName + "'?", "предупреждение", MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.OK)
            {
                // The reload and clearing happen only when the pool reports a successful delete; a
                // false result changes nothing and shows no message.
                if (_serviceSellings.DeleteItem(SelectedItem.Id))
                {
                    ListItems                                       = _serviceSellings.GetItems<CSelling>();
                    SelectedItem = null;
                }
            }
        }

        private DelegateCommand<object>?                        _mItemAdd;
        public ICommand? ItemAddCommand
        {
            get
            {
                return _mItemAdd ??= new DelegateCommand<object>(ItemAddExecute, ItemAddCanExecute);
            }
        }
        bool ItemAddCanExecute(object obj)
        {
            return true;
        }
        void ItemAddExecute(object obj)
        {
            // A default-constructed CSelling is stored. On success the list is reread and the
            // selection cleared; on failure nothing changes.
            var newItem                                         = new CSelling();
            bool result                                         = _serviceSellings.AddNewItem(newItem);
            if (result)
            {
                ListItems                                       = _serviceSellings.GetItems<CSelling>();
                SelectedItem                                    = null;
            }
        }
    }
}
