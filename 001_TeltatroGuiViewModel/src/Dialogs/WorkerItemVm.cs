/*
 * Edits one worker record. The constructor loads it by Id through a new workers pool. OkCommand
 * checks that Name is non-empty, saves through another new pool instance, and raises OnCloseWithOk
 * with the worker, then closes, only when the update succeeds. No dialog title is set here. Cancel
 * is inherited from BaseItemVm.
 */
using System;
using Teltatro.Pool.DBPool;
using Teltatro.Shared.Dto.Lists;

namespace Teltatro.Gui.ViewModel.Dialogs
{
    public class WorkerItemVm : BaseItemVm
    {
        #region DEFAULT CODE

        public event EventHandler<Object> OnCloseWithOk;

        public WorkerItemVm(Int32 workerId)
        {
            SelectedItem = new CPoolWorkers().GetItemById<Shared.CWorker>(workerId);
        }
        #endregion
        private Shared.CWorker m_Item;

        #region PROPERTIES
        public Shared.CWorker SelectedItem
        {
            get { return m_Item; }
            set
            {
                m_Item = value;
                OnPropertyChanged("SelectedItem");
            }
        }
        #endregion

        #region COMMANDS
        private CoreWpf.Commands.DelegateCommand<object> _mOkCommand = null;
        public System.Windows.Input.ICommand OkCommand
        {
            get
            {
                if (_mOkCommand == null)
                    _mOkCommand = new CoreWpf.Commands.DelegateCommand<object>(OkExecute, OkCanExecute);
                return _mOkCommand;
            }
        }
        private Boolean OkCanExecute(object obj)
        {
            return true;
        }
        /// <summary>
        /// If the update fails, nothing is shown and the dialog stays open with its edits.
        /// </summary>
        private void OkExecute(object obj)
        {
            if (CheckPlausibility())
            {
                if(new CPoolWorkers().UpdateItem<Shared.CWorker>(SelectedItem))
                {
                    OnCloseWithOk?.Invoke(this, SelectedItem);
                    Close();
                }
            }
        }

        /// <summary>
        /// A null or empty Name shows a message box and blocks the save. A name made only of
        /// whitespace passes.
        /// </summary>
        private Boolean CheckPlausibility()
        {
            if (String.IsNullOrEmpty(m_Item.Name))
            {
                System.Windows.MessageBox.Show("Поле 'имя' не может быть пустым", "ошибка", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return false;
            }
            return true;
        }
        #endregion
    }
}
