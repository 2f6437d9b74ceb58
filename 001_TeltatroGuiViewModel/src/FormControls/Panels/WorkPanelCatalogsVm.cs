/*
 * Catalog panel: lists catalogs from the database and offers edit, add and delete commands. Unlike
 * the other list panels, reading SelectedItem refetches the selected catalog by Id through
 * CPoolCatalogs, so every read with a selection costs a database call and returns the stored
 * state. OkExecute reads the _SelectedItem field directly to skip that call. After an edit closes
 * with OK, the list reloads and the same catalog, matched by Id, is selected again. Deleting is
 * refused while CheckProducts reports linked products.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.Dialogs;
using Teltatro.Gui.ViewModel.MsgBoxs;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Pool.DBPool;
using Teltatro.Shared;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    /// <summary>
    /// модель представления панели "Каталоги"
    /// </summary>
    public class WorkPanelCatalogsVm : WorkPanelVm
    {
        #region - Внутренние переменные -

        /// <summary>
        /// Catalogs shown in the view. The list is replaced as a whole on every reload.
        /// </summary>
        private List<CCatalog> _ListItems;
        /// <summary>
        /// The last selected catalog. The SelectedItem getter overwrites it with a fresh copy from
        /// the database on each read.
        /// </summary>
        private CCatalog _SelectedItem;
        /// <summary>
        /// Data-access object shared by the SelectedItem getter and all commands.
        /// </summary>
        private CPoolCatalogs _serviceCatalog = new CPoolCatalogs();
        private DelegateCommand<object> _mOpenEditDialog;
        private DelegateCommand<object> _mItemDelete;
        private DelegateCommand<object> _mItemAdd;
        /// <summary>
        /// Backing field for ItemEditCommand, which only forwards to OpenEditDialog.
        /// </summary>
        private DelegateCommand<object> _mItemEdit;
        #endregion

        #region - Конструкторы  -

        /// <summary>
        /// конструктор
        /// </summary>
        /// <param name="parentContent"></param>
        public WorkPanelCatalogsVm(WorkManagementVm parentContent)
            : base(parentContent)
        {
        }

        #endregion


        #region - Открытые методы  -

        /// <summary>
        /// метод инициализации класса
        /// </summary>
        /// <param name="node"></param>
        public override void ViewContentInitialize(NodeVm node)
        {
            // The initial load uses a new local CPoolCatalogs instead of the _serviceCatalog
            // field, then clears the selection.
            CPoolCatalogs pool = new CPoolCatalogs();
            ListItems = pool.GetItems<CCatalog>();
            SelectedItem = null;
        }

        #endregion

        #region - Внутренние методы  -

        /// <summary>
        /// свойство коллекция элеменов для вывода на экран
        /// </summary>
        public List<CCatalog> ListItems
        {
            get
            {
                return _ListItems;
            }
            set
            {
                _ListItems = value;
                // Notifies bindings so the view redraws the new list.
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// свойство выбраный элеменов в списке
        /// </summary>
        public CCatalog SelectedItem
        {
            get
            {
                // Each read with a selection replaces the field with the catalog fetched by its
                // Id. For example, a catalog renamed in the edit dialog shows its new caption on
                // the next read. With no selection, nothing is fetched.
                if (_SelectedItem != null)
                {
                    _SelectedItem = _serviceCatalog.GetItemById<CCatalog>(_SelectedItem.Id);
                }

                return _SelectedItem;
            }
            set
            {
                _SelectedItem = value;
                OnPropertyChanged();
            }
        }

        #region -  Команды  -

        /// <summary>
        /// команда на открытие на диалогового окна 
        /// </summary>
        public ICommand OpenEditDialog
        {
            get
            {
                // Lazy creation: the first read builds the command, and later reads reuse it.
                if (_mOpenEditDialog == null)
                    _mOpenEditDialog = new DelegateCommand<object>(OkExecute, OkCanExecute);
                return _mOpenEditDialog;
            }
        }
        private bool OkCanExecute(object obj)
        {
            return true;
        }
        private void OkExecute(object obj)
        {
            // Uses the field, not the property, so opening the dialog does not trigger a refetch.
            // Nothing happens without a selection.
            if (_SelectedItem != null)
            {
                var dialogEdit = new CatalogItemVm(_SelectedItem.Id);
                var subWindowEdit = new WindowsDialogManagerVm(dialogEdit);
                // Attached before ShowModal so the reload runs when the dialog closes with OK.
                dialogEdit.OnCloseWithOk += OnCloseEdit;
                subWindowEdit.ShowModal();
            }
        }
        /// <summary>
        /// метод обрабатывает событие на закрытие диалогового окна
        /// обновляет данные на экране
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnCloseEdit(object sender, object e)
        {
            // The Id is read before the list is replaced, and the loop then picks the new object
            // with that Id. For example, Id 7 reselects catalog 7 from the fresh list. If no item
            // matches, the previous selection is kept.
            int ID = SelectedItem.Id;
            ListItems = _serviceCatalog.GetItems<CCatalog>();
            foreach (CCatalog item in ListItems)
            {
                if (item.Id == ID) { SelectedItem = item; break; }
            }
        }
        /// <summary>
        /// команда на удаления элемента из БД
        /// </summary>
        public ICommand ItemDeleteCommand
        {
            get
            {
                if (_mItemDelete == null)
                    _mItemDelete = new DelegateCommand<object>(ItemDeleteExecute, ItemDeleteCanExecute);
                return _mItemDelete;
            }
        }
        private bool ItemDeleteCanExecute(object obj)
        {
            // Delete is enabled only while the list is non-empty.
            return (ListItems.Count > 0);
        }
        private void ItemDeleteExecute(object obj)
        {
            if (SelectedItem == null)
            {
                // With no selection, shows an error box and returns without touching the database.
                MessageBox.Show("Выберите каталог, для удаление!", "ошибка", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            // CheckProducts must return true for the delete to go ahead. False means products
            // still belong to this catalog, and the user is told to remove them first.
            if (!_serviceCatalog.CheckProducts(SelectedItem.Id))
            {
                MessageBox.Show("Каталог не может быть удалён!\nНекоторые товары привязаны к этому каталогу.\nУдалите вначале все товары из этого каталога.", "предупреждение", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            // Deletes only after OK in the confirmation box, and reloads only when DeleteItem
            // reports success.
            if (MessageBox.Show("Вы действительно хотите удалить каталог '" + SelectedItem.Caption + "'?", "предупреждение", MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.OK)
                if (_serviceCatalog.DeleteItem(SelectedItem.Id))
                {
                    ListItems = _serviceCatalog.GetItems<CCatalog>();
                    // Clearing the selection also stops the getter from fetching the deleted Id.
                    SelectedItem = null;
                }
        }

        /// <summary>
        /// команда на добавления  элемента из БД
        /// </summary>
        public ICommand ItemAddCommand
        {
            get
            {
                if (_mItemAdd == null)
                    _mItemAdd = new DelegateCommand<object>(ItemAddExecute, ItemAddCanExecute);
                return _mItemAdd;
            }
        }
        private bool ItemAddCanExecute(object obj)
        {
            return true;
        }
        private void ItemAddExecute(object obj)
        {
            // Adds a freshly constructed CCatalog. The list reloads and the selection clears only
            // when AddNewItem returns true.
            if (_serviceCatalog.AddNewItem<CCatalog>(new CCatalog()))
            {
                ListItems = _serviceCatalog.GetItems<CCatalog>();
                SelectedItem = null;
            }
        }
        /// <summary>
        /// команда на редактирования  элемента из БД
        /// </summary>
        public ICommand ItemEditCommand
        {
            get
            {
                if (_mItemEdit == null)
                    _mItemEdit = new DelegateCommand<object>(ItemEditExecute, ItemEditCanExecute);
                return _mItemEdit;
            }
        }
        private bool ItemEditCanExecute(object obj)
        {
            return true;
        }
        private void ItemEditExecute(object obj)
        {
            // Edit reuses the OpenEditDialog command, so both paths share the same selection check
            // and refresh.
            OpenEditDialog.Execute(null);
        }

        #endregion

        #endregion
    }
}
