using Teltatro.Gui.ViewModel.FormControls;

namespace Teltatro.Gui.ViewModel.Windows
{
    /// <summary>
    /// Model of the main window: the main menu above, the work tree and its panel below.
    /// </summary>
    public class MainWindowVm : SteuerElementBase
    {
        private MainMenuVm _mMainMenu;
        private WorkManagementVm _mWorkManagement;

        /// <summary>
        /// Built after the login, since the work tree is built from the signed-in worker's roles.
        /// </summary>
        public MainWindowVm()
        {
            MainWindowVm self = this;
            MainMenu = new MainMenuVm(ref self);
            WorkManagement = new WorkManagementVm(ref self);
        }

        public MainMenuVm MainMenu
        {
            get => _mMainMenu;
            set
            {
                _mMainMenu = value;
                OnPropertyChanged(nameof(MainMenu));
            }
        }

        public WorkManagementVm WorkManagement
        {
            get => _mWorkManagement;
            set
            {
                _mWorkManagement = value;
                OnPropertyChanged(nameof(WorkManagement));
            }
        }
    }
}
