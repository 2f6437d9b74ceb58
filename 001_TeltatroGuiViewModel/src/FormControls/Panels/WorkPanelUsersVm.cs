/*
 * User panel: loads CUser items through CPoolUsers into ListItems and lets the user open an edit
 * dialog for the selected user. Editing is its only command. After the UserItemVm dialog closes
 * with OK, the list is reloaded and the selection cleared. Each load creates its own CPoolUsers
 * instance instead of keeping one in a field.
 */
using System.Collections.Generic;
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
    /// модель представления панели табло пользователей
    /// </summary>
    public class WorkPanelUsersVm:WorkPanelVm
    {
        #region - Внутренние переменные -

        /// <summary>
        /// Users shown in the view. The list is replaced as a whole on every reload.
        /// </summary>
        private List<CUser> m_ListItems;
        /// <summary>
        /// The selected user, or null when nothing is selected.
        /// </summary>
        private CUser m_SelectedItem;
        /// <summary>
        /// Null until OpenEditDialog is first read, then cached.
        /// </summary>
        private DelegateCommand<object> _mOpenEditDialog;
        #endregion

        #region - Конструкторы  -

        /// <summary>
        /// конструктор 
        /// </summary>
        /// <param name="parentContent">ссылка на рабочую область</param>
        public WorkPanelUsersVm(WorkManagementVm parentContent)
            : base (parentContent)            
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
            // Loads every user and clears the selection, so that nothing from an earlier load
            // stays selected.
            CPoolUsers pool = new CPoolUsers();
            ListItems = pool.GetItems<CUser>();
            SelectedItem = null;
        }
        #endregion

        #region - Внутренние методы  - 

        /// <summary>
        /// свойство коллекция элеменов для вывода на экран
        /// </summary>
        public List<CUser> ListItems
        {
            get
            {
                return m_ListItems;
            }
            set
            {
                m_ListItems = value;
                // Notifies bindings so the view picks up the new list.
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// свойство выбраный элеменов в списке
        /// </summary>
        public CUser SelectedItem
        {
            get
            {
                return m_SelectedItem;
            }
            set
            {
                m_SelectedItem = value;
                OnPropertyChanged();
            }
        }
        #region -  Команды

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
            return true;
        }
        private void OkExecute(object obj)
        {            
            // Without a selection the command does nothing, though OkCanExecute reports true.
            if (SelectedItem != null)
            {
                var dialogEdit = new UserItemVm(SelectedItem.Id); 
                var subWindowEdit= new WindowsDialogManagerVm(dialogEdit);
                // The handler is attached before ShowModal so it is in place when the dialog
                // closes with OK.
                dialogEdit.OnCloseWithOk += OnCloseEdit;
                subWindowEdit.ShowModal();
            }
   
        }
        #endregion

        /// <summary>
        /// метод обрабатывает событие на закрытие диалогового окна
        /// обновляет данные на экране
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnCloseEdit(object sender, object e)
        {
            // Reloads with a new CPoolUsers, and drops the selection rather than restoring it.
            ListItems = new CPoolUsers().GetItems<CUser>();
            SelectedItem = null;
        }

    
        #endregion

        #endregion
    }
}
