using Teltatro.Gui.ViewModel.NetTreeView.View;

namespace Teltatro.Gui.ViewModel.Services
{
    /// <summary>
    /// A work panel that loads its data for the tree node it was opened from.
    /// </summary>
    public interface IViewContent
    {
        void ViewContentInitialize(NodeVm node);
    }
}
