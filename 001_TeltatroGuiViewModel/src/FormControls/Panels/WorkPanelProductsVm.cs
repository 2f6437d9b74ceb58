/*
 * Shows the products read from a CPoolProducts pool and lets the user edit, delete or add them.
 * The list and the selection sit behind properties that raise change notifications, and every
 * successful change reads the whole list again from the pool and clears the selection. Editing
 * opens a modal dialog for the selected product's Id and refreshes only when that dialog reports
 * closing with OK. Each command is built on first read and cached in its field.
 */
using System.Collections.Generic;
using System.Windows.Input;
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.Dialogs;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Pool.DBPool;
using Teltatro.Shared;
using MsgVm = Teltatro.Gui.ViewModel.MsgBoxs.MsgVm;
using System.Windows;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    public class WorkPanelProductsVm : WorkPanelVm
    {
        /// <summary>
        /// One pool instance serves every read, add and delete of this panel.
        /// </summary>
        private CPoolProducts               _serviceProducts = new CPoolProducts();
        private List<CProduct>              m_ListItems;
        private CProduct                    m_SelectedItem;
        public WorkPanelProductsVm(WorkManagementVm parentContent) : base(parentContent)
        {
        }

        /// <summary>
        /// Reloads the list and clears the selection through the properties, so the view is
        /// notified of both.
        /// </summary>
        public override void ViewContentInitialize(NodeVm node)
        {
            ListItems                                       = _serviceProducts.GetItems<CProduct>();
            SelectedItem                                    = null;
        }

        public List<CProduct> ListItems
        {
            get { return m_ListItems; }
            set
            {
                m_ListItems                                 = value;
                OnPropertyChanged("ListItems");
            }
        }

        public CProduct SelectedItem
        {
            get { return m_SelectedItem; }
            set
            {
                m_SelectedItem                              = value;
                OnPropertyChanged("SelectedItem");
            }
        }

        private DelegateCommand<object>? _mOpenEditDialog;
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
            // With no selection the command does nothing and shows no message, unlike delete.
            if (SelectedItem != null)
            {
                var itemForm                                = new ProductItemVm(SelectedItem.Id);
                var windowItemForm                          = new WindowsDialogManagerVm(itemForm);
                // The handler is attached before the dialog is shown, so it is in place when the
                // dialog closes with OK; closing any other way leaves the list as it is.
                itemForm.OnCloseWithOk                      += OnCloseEdit;
                windowItemForm.ShowModal();
            }
        }
        void OnCloseEdit(object? sender, object? e)
        {
            ListItems                                       = _serviceProducts.GetItems<CProduct>();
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
            // Delete is enabled only while the list holds at least one product; it reads
            // ListItems, which is first set by ViewContentInitialize.
            return ListItems.Count > 0;
        }
        void ItemDeleteExecute(object obj)
        {
            if (SelectedItem == null)
            {
                MessageBox.Show("Выберите продукт, для удаление!", "ошибка", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            // Only an OK answer in the confirmation, which names the product, goes on to delete;
            // Cancel leaves the list and selection untouched.
            if (MessageBox.Show("Вы действительно хотите удалить данные о '" + SelectedItem.Name + "'?", "предупреждение", MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.OK)
            {
                // The list is reloaded only when the pool reports success; on false nothing
                // changes and no message is shown.
                if (_serviceProducts.DeleteItem(SelectedItem.Id))
                {
                    ListItems                                       = _serviceProducts.GetItems<CProduct>();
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
            // The new product is default-constructed; its values are whatever CProduct's
            // constructor sets.
            var newItem                                 = new CProduct();
            bool result                                 = _serviceProducts.AddNewItem(newItem);
            if (result)
            {
                ListItems                                       = _serviceProducts.GetItems<CProduct>();
                // The selection is cleared, so the added product is not selected automatically.
                SelectedItem                                    = null;
            }
        }
    }
}
