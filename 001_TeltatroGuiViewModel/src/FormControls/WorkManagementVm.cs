/*
 * Holds the two parts of the work area, the navigation tree and the panel for the selected node,
 * and exposes both as notifying properties. The panel starts as a plain WorkPanelVm and is
 * replaced by the tree's selection handler.
 */
using Teltatro.Gui.ViewModel.FormControls.Panels;
using Teltatro.Gui.ViewModel.Windows;

namespace Teltatro.Gui.ViewModel.FormControls
{
    public class WorkManagementVm : SteuerElementBase
    {
        private MainWindowVm                                _parentContent;
        private WorkTreeVm                                  _mWorkTreeContent;
        private WorkPanelVm                                 _mWorkPanelContent;

        /// <summary>
        /// The MainWindowVm is passed by ref but only stored.
        /// </summary>
        public WorkManagementVm(ref MainWindowVm parentContent)
        {
            _parentContent                                  = parentContent;
            _mWorkTreeContent                               = new WorkTreeVm(this);
            _mWorkPanelContent                              = new WorkPanelVm(this);

            // Both fields are set before the tree is filled, so a selection handler that reads
            // WorkPanelContent during the fill finds a panel.
            _mWorkTreeContent.RefreshTreeView(false);
            WorkTreeContent                                 = _mWorkTreeContent;
            WorkPanelContent                                = _mWorkPanelContent;
        }

        public WorkTreeVm? WorkTreeContent
        {
            get { return _mWorkTreeContent; }
            set
            {
                _mWorkTreeContent                           = value;
                OnPropertyChanged("WorkTreeContent");
            }
        }

        public WorkPanelVm? WorkPanelContent
        {
            get { return _mWorkPanelContent; }
            set
            {
                _mWorkPanelContent                          = value;
                OnPropertyChanged("WorkPanelContent");
            }
        }
    }
}
