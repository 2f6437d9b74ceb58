/*
 * Shows the article list from the database and lets the user edit, add and delete articles.
 * ViewContentInitialize fills ListItems from CPoolArticles and clears the selection. Each command
 * that changes data then reloads the whole list the same way and clears SelectedItem again.
 * Editing opens an ArticleItemVm dialog for the selected Id and reloads once that dialog raises
 * OnCloseWithOk. Each command is created on first access and cached in its field, so later reads
 * of the property return the same instance.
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

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    /// <summary>
    /// модель представления панели "Статьи"
    /// </summary>
    public class WorkPanelArticlesVm:WorkPanelVm
    {
        #region - Внутренние переменные -

        /// <summary>
        /// Articles shown in the view. The list is replaced as a whole on every reload rather than
        /// modified.
        /// </summary>
        private List<CArticle> m_ListItems;
        private CArticle m_SelectedItem;
        /// <summary>
        /// A single data-access object kept for the life of the panel and shared by the initializer
        /// and all commands.
        /// </summary>
        private CPoolArticles _serviceArticle = new CPoolArticles();
        /// <summary>
        /// Command backing fields stay null until the matching property is first read.
        /// </summary>
        private DelegateCommand<object> _mOpenEditDialog;
        private DelegateCommand<object> _mItemDelete;
        private DelegateCommand<object> _mItemAdd;
        #endregion

        #region - Конструкторы  -
        public WorkPanelArticlesVm(WorkManagementVm parentContent)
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
            // Loads every article and resets the selection, so that no object from an earlier load
            // stays selected.
            ListItems = _serviceArticle.GetItems<CArticle>();
            SelectedItem = null;
        }

        #endregion

        #region - Внутренние методы  -

        /// <summary>
        /// свойство коллекция элеменов для вывода 
        /// </summary>
        public List<CArticle> ListItems
        {
            get { return m_ListItems; }
            set
            {
                m_ListItems = value;
                // Notifies bindings so the view picks up the newly assigned list.
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// свойство выбраный элеменов в списке
        /// </summary>
        public CArticle SelectedItem
        {
            get { return m_SelectedItem; }
            set
            {
                m_SelectedItem = value;
                OnPropertyChanged();
            }
        }
        #region - Команды  -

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
            // Without a selection the command does nothing, even though OkCanExecute still reports
            // true.
            if (SelectedItem != null)
            {
                var dialogEdit = new ArticleItemVm(SelectedItem.Id);
                var subWindowEdit = new WindowsDialogManagerVm(dialogEdit);
                // The handler is attached before ShowModal so that it is in place when the dialog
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
            // Reloads after a successful edit. The selection is dropped rather than restored.
            ListItems = _serviceArticle.GetItems<CArticle>();
            SelectedItem = null;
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
            // Delete is enabled only while the list holds at least one item.
            return (ListItems.Count > 0);
        }
        private void ItemDeleteExecute(object obj)
        {
            if (SelectedItem == null)
            {
                // With no selection, shows an error box and stops before any database call.
                MessageBox.Show("Выберите пользователя, для удаление!", "ошибка", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            // Deletion runs only after OK in the confirmation box, and the list reloads only when
            // DeleteItem reports success. On Cancel or a failed delete, the list and selection
            // stay as they are.
            if (MessageBox.Show("Вы действительно хотите удалить данные о '" + SelectedItem.ISBN + "'?", "предупреждение", MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.OK)
                if (_serviceArticle.DeleteItem(SelectedItem.Id))
                {
                    ListItems = _serviceArticle.GetItems<CArticle>();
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
            // Inserts a freshly constructed CArticle. The list reloads and the selection clears
            // only when AddNewItem returns true.
            if (_serviceArticle.AddNewItem<CArticle>(new CArticle()))
            {
                ListItems = _serviceArticle.GetItems<CArticle>();
                SelectedItem = null;
            }
        }

        #endregion

        #endregion       
    }
}
