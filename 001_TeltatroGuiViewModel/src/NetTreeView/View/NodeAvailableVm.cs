using System.Collections.ObjectModel;
using Teltatro.Gui.ViewModel.Content;

namespace Teltatro.Gui.ViewModel.NetTreeView.View
{
    /// <summary>
    /// Root list of a tree view; WorkTreeVm replaces it as a whole on every refresh.
    /// </summary>
    public class NodeAvailableVm : SteuerElementBase
    {
        private ObservableCollection<NodeVm> m_Nodes;

        public NodeAvailableVm()
        {
            ContentSupplier = new ContentSupplier(this);
            m_Nodes = new ObservableCollection<NodeVm>();
        }

        public ObservableCollection<NodeVm> Nodes
        {
            get { return m_Nodes; }
            set
            {
                m_Nodes = value;
                OnPropertyChanged("Nodes");
            }
        }
    }
}
