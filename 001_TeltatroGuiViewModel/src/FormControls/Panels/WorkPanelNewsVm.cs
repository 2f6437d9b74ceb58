/*
 * News panel: loads CNews items through CPoolNews into ListItems and offers edit, add and delete
 * commands. Every change reloads the full list. After an edit closes with OK the edited item is
 * reselected by Id, while add and delete clear the selection. ItemEditCommand and OpenEditDialog
 * open the same NewsItemVm dialog for the selected Id. Each command object is built on first
 * access and cached in its field.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.Dialogs;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Pool.DBPool;
using Teltatro.Shared;
using Teltatro.Shared.Dto.Lists;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    /// <summary>
    /// модель представления панели "Новости"
    /// </summary>
    public class WorkPanelNewsVm : WorkPanelVm
    {
        #region - Внутренние переменные -

        /// <summary>
        /// News items shown in the view. The list is replaced as a whole on every reload.
        /// </summary>
        private List<CNews> _ListItems;
        /// <summary>
        /// The currently selected news item, or null when nothing is selected.
        /// </summary>
        private CNews _SelectedItem;
        private CFile _Image;
        /// <summary>
        /// Data-access object shared by all commands of this panel.
        /// </summary>
        private CPoolNews _serviceNews = new CPoolNews();
        private DelegateCommand<object> _mOpenEditDialog;
        private DelegateCommand<object> _mItemDelete;
        private DelegateCommand<object> _mItemAdd;
        /// <summary>
        /// Backing field for ItemEditCommand, which forwards to OpenEditDialog.
        /// </summary>
        private DelegateCommand<object> _mItemEdit;
        #endregion

        #region - Конструкторы  -

        /// <summary>
        /// конструктор
        /// </summary>
        /// <param name="parentContent"></param>
        public WorkPanelNewsVm(WorkManagementVm parentContent)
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
            // The initial load uses a new local CPoolNews instead of the _serviceNews field, then
            // clears the selection.
            CPoolNews pool = new CPoolNews();
            ListItems = pool.GetItems<CNews>();
            SelectedItem = null;
        }

        #endregion

        #region - Внутренние методы  -

        /// <summary>
        /// свойство коллекция элеменов для вывода на экран
        /// </summary>
        public List<CNews> ListItems
        {
            get
            {
                return _ListItems;
            }
            set
            {
                _ListItems = value;
                // Notifies bindings so the view picks up the new list.
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// свойство выбраный элеменов в списке
        /// </summary>
        public CNews SelectedItem
        {
            get
            {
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
                // Lazy creation: the first read builds the command, and later reads return the
                // same instance.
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
            // Nothing happens without a selection, although OkCanExecute still reports true.
            if (_SelectedItem!=null)
            {
                var dialogEdit = new NewsItemVm(_SelectedItem.Id); 
                var subWindowEdit= new WindowsDialogManagerVm(dialogEdit);
                // The handler is attached before ShowModal so that the reload runs when the dialog
                // closes with OK.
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
            // The Id is saved before the list is replaced, and the loop then finds the reloaded
            // item with that Id. For example, after editing news 12, the new object for 12 becomes
            // selected. If the item is gone, the previous object stays selected.
            int ID= SelectedItem.Id;
            ListItems = _serviceNews.GetItems<CNews>();
            foreach (CNews item in ListItems)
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
            if (SelectedItem==null)
            {
                // With no selection, shows an error box and returns before any database call.
                MessageBox.Show("Выберите новость, для удаления!", "ошибка", MessageBoxButton.OK , MessageBoxImage.Error);
                return;
            }
            // Deletes only after OK in the confirmation box. The list reloads and the selection
            // clears only when DeleteItem reports success.
            if (MessageBox.Show("Вы действительно хотите удалить новость '" + SelectedItem.Caption + "'?", "предупреждение", MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.OK)
            if (_serviceNews.DeleteItem(SelectedItem.Id))
            {
                ListItems = _serviceNews.GetItems<CNews>();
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
            // Adds a freshly constructed CNews and refreshes only when AddNewItem returns true.
            if (_serviceNews.AddNewItem<CNews>(new CNews()))
            {
                ListItems = _serviceNews.GetItems<CNews>();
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
            // Routes the edit button through OpenEditDialog so both paths share the selection
            // check and the reload.
            OpenEditDialog.Execute(null);
        }

        #endregion

        #endregion
     }
}
