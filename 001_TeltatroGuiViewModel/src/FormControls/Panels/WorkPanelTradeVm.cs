/*
 * Trade panel view model: it inherits switching from WorkPanelVm, and its initializer loads
 * nothing.
 */
using Teltatro.Gui.ViewModel.NetTreeView.View;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    public class WorkPanelTradeVm : WorkPanelVm
    {
        #region - Конструкторы  -

        public WorkPanelTradeVm(WorkManagementVm parentContent)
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
        }

        #endregion

    }
}
