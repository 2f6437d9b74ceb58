/*
 * Finance panel whose initialization only casts the node to NodeFinanceVm; any other node type
 * makes the cast throw InvalidCastException.
 */
using Teltatro.Gui.ViewModel.NetTreeView.View;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    public class WorkPanelFinanceVm : WorkPanelVm
    {
        public WorkPanelFinanceVm(WorkManagementVm parentContent) : base(parentContent)
        {
        }

        public override void ViewContentInitialize(NodeVm node)
        {
            var nodeFinanceMainVm       = (NodeFinanceVm)node;
        }
    }
}
