/*
 * Administration panel view model. It adds nothing to the base panel except its initializer, so
 * switching content and the ClickOpenContent command both come from WorkPanelVm.
 */
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.Dialogs;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Pool.DBPool;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    /// <summary>
    /// модель представления панели администрирования
    /// </summary>
    public class WorkPanelAdminVm:WorkPanelVm
    {
        #region - Конструкторы  -

        public WorkPanelAdminVm(WorkManagementVm parentContent)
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
            // The cast throws InvalidCastException for a node of another type. The null that
            // WorkPanelVm.OpenContent passes in casts to null without throwing.
            NodeAdminVm nodeA = (NodeAdminVm)node;
        }

        #endregion

    }
}
