/*
 * Abstract base for tree nodes. It holds a bindable child list, plus expansion, caption, icon and
 * selection state, and four node events: selected, removed, add and edit. Each public event wraps
 * a private one whose accessors also print the handler's method name to the console. Setting
 * IsSelected to true raises the selected event, and the protected Changed methods let derived
 * classes raise the others. Every property setter raises PropertyChanged without comparing the old
 * and new values.
 */
using CoreWpf.Converters;
using Teltatro.Gui.ViewModel.Content;
using System;

namespace Teltatro.Gui.ViewModel.NetTreeView.View
{
    public abstract class NodeVm : SteuerElementBase
    {
        

        public delegate void OnSelectedtHandler(NodeVm node);

        private event OnSelectedtHandler EventOnSelectedNode;
        public event OnSelectedtHandler OnSelectedNode
        {
            add
            {
                this.EventOnSelectedNode += value;
                // Logs each subscription by the handler's method name. The handler must not be
                // null, since its Method is read.
                System.Console.WriteLine(value.Method.Name + " added");
            }
            remove
            {
                this.EventOnSelectedNode -= value;
                System.Console.WriteLine(value.Method.Name + " removed");
            }
        }

        protected virtual void OnSelectedNodeChanged(object obj)
        {
            // Raises the event with this node as the argument; obj is not used.
            this.EventOnSelectedNode?.Invoke(this);
        }

       

        public delegate void OnRemovedtHandler(NodeVm node);

        private event OnRemovedtHandler EventOnRemovedNode;
        public event OnRemovedtHandler OnRemovedNode
        {
            add
            {
                this.EventOnRemovedNode += value;
                System.Console.WriteLine(value.Method.Name + " added");
            }
            remove
            {
                this.EventOnRemovedNode -= value;
                System.Console.WriteLine(value.Method.Name + " removed");
            }
        }

        protected virtual void OnRemovedNodeChanged(object obj)
        {
            this.EventOnRemovedNode?.Invoke(this);
        }


        public delegate void OnAddtHandler(NodeVm node);

        private event OnAddtHandler EventOnAddNode;
        public event OnAddtHandler OnAddNode
        {
            add
            {
                this.EventOnAddNode += value;
                System.Console.WriteLine(value.Method.Name + " added");
            }
            remove
            {
                this.EventOnAddNode -= value;
                System.Console.WriteLine(value.Method.Name + " removed");
            }
        }

        protected virtual void OnAddNodeChanged(object obj)
        {
            // Unlike the selected and removed events, this passes obj cast to NodeVm rather than
            // this, so the argument is the added node. An obj that is not a NodeVm throws
            // InvalidCastException; a null obj is passed on as null.
            this.EventOnAddNode?.Invoke((NodeVm)obj);
        }



        public delegate void OnEditHandler(NodeVm node);

        private event OnEditHandler EventOnEditNode;
        public event OnEditHandler OnEditNode
        {
            add
            {
                this.EventOnEditNode += value;
                System.Console.WriteLine(value.Method.Name + " Edited");
            }
            remove
            {
                this.EventOnEditNode -= value;
                System.Console.WriteLine(value.Method.Name + " removed");
            }
        }

        protected virtual void OnEditNodeChanged(object obj)
        {
            // Like the add event, this forwards obj as the edited node, not this.
            this.EventOnEditNode?.Invoke((NodeVm)obj);
        }



        public NodeVm()
        {
            ContentSupplier = new ContentSupplier(this);
            // Every node starts with an empty child list, so ChildNodes is non-null until it is
            // replaced.
            this._ChildNodes = new NodesVm();
            // Assigning false raises PropertyChanged but not the selected event.
            IsSelected = false;
        }

        /// <summary>
        /// A public field rather than a property, so changing it raises no PropertyChanged.
        /// </summary>
        public String Name;

        #region Properties
        private NodesVm _ChildNodes;


        public NodesVm ChildNodes
        {
            get { return _ChildNodes; }
            set
            {
                _ChildNodes = value;
                OnPropertyChanged("ChildNodes");
            }
        }
        private bool _IsExpanded;

        public bool IsExpanded
        {
            get { return _IsExpanded; }
            set
            {

                _IsExpanded = value;
                OnPropertyChanged("IsExpanded");
            }
        }
        private string _Caption;

        public string Caption
        {
            get { return _Caption; }
            set
            {
                _Caption = value;
                OnPropertyChanged("Caption");
            }
        }
        private EPanelType _Icon;

        public EPanelType Icon
        {
            get { return _Icon; }
            set
            {
                _Icon = value;
                OnPropertyChanged("Icon");
            }
        }
        private bool _IsSelected;

        public bool IsSelected
        {
            get { return _IsSelected; }
            set
            {
                _IsSelected = value;
                OnPropertyChanged("IsSelected");
                // Fires on every assignment of true, even when the node is already selected;
                // deselecting raises nothing.
                if (_IsSelected)
                {
                    this.EventOnSelectedNode?.Invoke(this);
                }
            }
        }
        #endregion
    }
}
