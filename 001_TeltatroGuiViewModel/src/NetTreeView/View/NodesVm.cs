/*
 * Bindable wrapper around an ObservableCollection of tree nodes, used as a node's child list. Add
 * and Remove act on the current collection. Assigning Items swaps in a whole new collection and
 * raises PropertyChanged; after that, Add and Remove act on the new collection.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using CoreWpf.Commands;
using CoreWpf.Converters;

namespace Teltatro.Gui.ViewModel.NetTreeView.View
{
    /// <summary>
    /// XmlInclude lets XmlSerializer handle the two listed NodeVm subtypes when serializing this
    /// type.
    /// </summary>
    [Serializable]
    [System.Xml.Serialization.XmlInclude(typeof(NodeMobileVm))]
    [System.Xml.Serialization.XmlInclude(typeof(NodeAdminVm))]
    public class NodesVm : SteuerElementBase
    {

        #region Constructors & Destructors


        public NodesVm()
        {
            m_Nodes = new ObservableCollection<NodeVm>();
        }


        #endregion

        #region Methods

        public void Add(NodeVm node)
        {
            this.m_Nodes.Add(node);
        }

        /// <summary>
        /// Removing a node that is not present changes nothing. Duplicates are allowed, and Remove
        /// drops only the first match.
        /// </summary>
        public void Remove(NodeVm node)
        {
            this.m_Nodes.Remove(node);
        }

        #endregion

        #region : Field :
        private ObservableCollection<NodeVm> m_Nodes;
        #endregion

        #region : Properties :

        public ObservableCollection<NodeVm> Items
        {
            get { return this.m_Nodes; }

            set
            {
                this.m_Nodes = value;
                OnPropertyChanged("Items");
            }
        }

        #endregion
    }
}
