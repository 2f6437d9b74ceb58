/*
 * Staff panel: loads CWorker items through CPoolWorkers into ListItems and offers edit, add and
 * delete commands. Unlike the other panels here, OpenEditDialog reports that it can execute only
 * while a worker is selected. Each change reloads the whole list and clears the selection. After
 * an edit, the reload happens only through the dialog's OnCloseWithOk event.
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
    /// модель представления панели сотрудников
    /// </summary>
    public class WorkPanelWorkersVm:WorkPanelVm
    {
        #region - Внутренние переменные -

        /// <summary>
        /// Workers shown in the view. The list is replaced as a whole on every reload.
        /// </summary>
        private List<CWorker> _ListItems;
        /// <summary>
        /// The selected worker, or null when nothing is selected.
        /// </summary>
        private CWorker _SelectedItem;
        /// <summary>
        /// Data-access object shared by the edit, delete and add paths.
        /// </summary>
        private CPoolWorkers _serviceWorkers = new CPoolWorkers();
        private DelegateCommand<object> _mOpenEditDialog;
        private DelegateCommand<object> _mWorkerDelete;
        private DelegateCommand<object> _mWorkerAdd;
        #endregion

        #region - Конструкторы  -

        /// <summary>
        /// конструктор
        /// </summary>
        /// <param name="parentContent"></param>
        public WorkPanelWorkersVm(WorkManagementVm parentContent)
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
            // The initial load uses a new local CPoolWorkers instead of the _serviceWorkers field,
            // then clears the selection.
            CPoolWorkers pool = new CPoolWorkers();
            ListItems = pool.GetItems<CWorker>();
            SelectedItem = null;
        }

        #endregion

        #region - Внутренние методы  -

        /// <summary>
        /// свойство коллекция элеменов для вывода на экран
        /// </summary>
        public List<CWorker> ListItems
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
        public CWorker SelectedItem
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

        #region - Команда на открытие на диалогового окна - CommandOpenDialog -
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
            // Enabled only while a worker is selected. OkExecute repeats the same check before
            // opening the dialog.
            return (_SelectedItem != null);
        }
        private void OkExecute(object obj)
        {
            if (_SelectedItem!=null)
            {
                var dialogEdit = new WorkerItemVm(_SelectedItem.Id); 
                var subWindowEdit= new WindowsDialogManagerVm(dialogEdit);
                // The handler is attached before ShowModal so the reload runs when the dialog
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
            // Reloads after a successful edit, and drops the selection rather than restoring it.
            ListItems=_serviceWorkers.GetItems<CWorker>();
            SelectedItem = null;
        }
        #endregion

        /// <summary>
        /// команда на удаления пользователя из БД
        /// </summary>
        public ICommand WorkerDeleteCommand
        {
            get
            {
                if (_mWorkerDelete == null)
                    _mWorkerDelete = new DelegateCommand<object>(WorkerDeleteExecute, WorkerDeleteCanExecute);
                return _mWorkerDelete;
            }
        }
        private bool WorkerDeleteCanExecute(object obj)
        {
            // Delete is enabled only while the list is non-empty.
            return (ListItems.Count > 0);
        }
        private void WorkerDeleteExecute(object obj)
        {
            if (SelectedItem==null)
            {
                // With no selection, shows an error box and returns before any database call.
                MessageBox.Show("Выберите пользователя, для удаление!","ошибка",MessageBoxButton.OK,MessageBoxImage.Error);
                return;
            }
            // Deletes only after OK in the confirmation box, which names the worker. The list
            // reloads only when DeleteItem reports success, and otherwise the list and selection
            // stay as they are.
            if (MessageBox.Show("Вы действительно хотите удалить данные о пользователе '" + SelectedItem.Name + "'?", "предупреждение", MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.OK)
            if (_serviceWorkers.DeleteItem(SelectedItem.Id))
            {
                ListItems = _serviceWorkers.GetItems<CWorker>();
                SelectedItem= null;
            }
        }

        /// <summary>
        /// команда на добавления пользователя из БД
        /// </summary>
        public ICommand WorkerAddCommand
        {
            get
            {
                if (_mWorkerAdd == null)
                    _mWorkerAdd = new DelegateCommand<object>(WorkerAddExecute, WorkerAddCanExecute);
                return _mWorkerAdd;
            }
        }
        private bool WorkerAddCanExecute(object obj)
        {
            return true;
        }
        private void WorkerAddExecute(object obj)
        {
            // Adds a freshly constructed CWorker. The list reloads and the selection clears only
            // when AddNewItem returns true.
            if (_serviceWorkers.AddNewItem<CWorker>(new CWorker()))
            {
                ListItems = _serviceWorkers.GetItems<CWorker>();
                SelectedItem = null;
            }
        }

        #endregion

        #endregion

    }
}
