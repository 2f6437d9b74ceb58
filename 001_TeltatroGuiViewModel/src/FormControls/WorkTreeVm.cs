/*
 * Builds the navigation tree from the logged-in worker's roles and swaps the work panel when a
 * node is selected. RefreshTreeView puts a new container in NetworkAvailable with one root
 * NodeMainVm whose groups depend on four role flags, and it attaches OnSelectedNodeWork to every
 * node it creates. The handler maps the node's type to a panel type on the parent WorkManagementVm
 * and creates a panel only when the current one is of another type. It then always calls
 * ViewContentInitialize, so selecting the same kind of node again reloads the existing panel.
 */
using Teltatro.Gui.ViewModel.NetTreeView.View;

namespace Teltatro.Gui.ViewModel.FormControls
{
    public class WorkTreeVm : SteuerElementBase
    {
        /// <summary>
        /// The management view model whose WorkPanelContent the selection handler replaces and
        /// initializes.
        /// </summary>
        private WorkManagementVm                    m_parentContent;

        private NodeAvailableVm?                    m_NetworkAvailable;

        public WorkTreeVm(WorkManagementVm parentContent)
        {
            m_parentContent                         = parentContent;

            // The WorkManagementVm constructor calls RefreshTreeView, which replaces this
            // container.
            m_NetworkAvailable                      = new NodeAvailableVm();
        }

        public NodeAvailableVm? NetworkAvailable
        {
            get { return m_NetworkAvailable; }
            set
            {
                m_NetworkAvailable                  = value;
                OnPropertyChanged("NetworkAvailable");
            }
        }

        /// <summary>
        /// Rebuilds every node from scratch on each call. Groups are added in the fixed order
        /// admin, mobile, trade, finance, each only if its role flag is set. For example, a worker
        /// with only RoleMobile and RoleFinance gets a root with a mobile group (users, files,
        /// news, catalogs) and a finance group (one staff node).
        /// </summary>
        public void RefreshTreeView(bool forceRefresh)
        {
            // Assigning a new container through the property drops the old tree from the view and
            // raises the change notification before any node is built.
            NetworkAvailable                            = new NodeAvailableVm();

            var nodeMain                                = new NodeMainVm(this);
            nodeMain.OnSelectedNode                     += OnSelectedNodeWork;

            // RoleAdmin is read from the global logged-in worker at the time of the call, so a
            // role change shows only after the tree is rebuilt.
            if (Globals.GDeclare.GWorkerLogined.RoleAdmin)
            {
                NodeVm                      nodeAdmin       = new NodeAdminVm();
                // Group nodes are subscribed as well as leaves, because selecting a group switches
                // to that group's own panel type.
                nodeAdmin.OnSelectedNode                    += OnSelectedNodeWork;

                NodeVm                      nodeWorkers     = new NodeWorkersVm();
                nodeWorkers.OnSelectedNode                  += OnSelectedNodeWork;
                nodeAdmin.ChildNodes.Add(nodeWorkers);

                nodeMain.ChildNodes.Add(nodeAdmin);
            }
            if (Globals.GDeclare.GWorkerLogined.RoleMobile)
            {
                NodeVm          nodeMobile          = new NodeMobileVm();
                nodeMobile.OnSelectedNode           += OnSelectedNodeWork;

                NodeVm          nodeMobileUsers     = new NodeUsersVm();
                nodeMobileUsers.OnSelectedNode      += OnSelectedNodeWork;
                nodeMobile.ChildNodes.Add(nodeMobileUsers);

                // NodeFilesVm is the node that leads to WorkPanelFilesVm in the selection handler.
                NodeVm          nodeStorage         = new NodeFilesVm();
                nodeStorage.OnSelectedNode          += OnSelectedNodeWork;
                nodeMobile.ChildNodes.Add(nodeStorage);

                NodeVm          nodeMobileNews      = new NodeNewsVm();
                nodeMobileNews.OnSelectedNode       += OnSelectedNodeWork;
                nodeMobile.ChildNodes.Add(nodeMobileNews);

                NodeVm          nodeMobileCatalogs  = new NodeCatalogsVm();
                nodeMobileCatalogs.OnSelectedNode   += OnSelectedNodeWork;
                nodeMobile.ChildNodes.Add(nodeMobileCatalogs);

                nodeMain.ChildNodes.Add(nodeMobile);
            }

            if (Globals.GDeclare.GWorkerLogined.RoleSelling)
            {
                NodeVm          nodeTrade           = new NodeTradeVm();
                nodeTrade.OnSelectedNode            += OnSelectedNodeWork;

                NodeVm          nodeTradeArticles   = new NodeArticlesVm();
                nodeTradeArticles.OnSelectedNode    += OnSelectedNodeWork;
                nodeTrade.ChildNodes.Add(nodeTradeArticles);

                NodeVm          nodeTradeProducts   = new NodeProductsVm();
                nodeTradeProducts.OnSelectedNode    += OnSelectedNodeWork;
                nodeTrade.ChildNodes.Add(nodeTradeProducts);

                NodeVm          nodeTradeSellings   = new NodeSellingsVm();
                nodeTradeSellings.OnSelectedNode    += OnSelectedNodeWork;
                nodeTrade.ChildNodes.Add(nodeTradeSellings);

                nodeMain.ChildNodes.Add(nodeTrade);
            }

            if (Globals.GDeclare.GWorkerLogined.RoleFinance)
            {
                NodeVm          nodeFinance         = new NodeFinanceVm();
                nodeFinance.OnSelectedNode          += OnSelectedNodeWork;

                // NodeSolarStaffVm under finance maps to WorkPanelSolarStaffVm, the catalog list
                // panel.
                NodeVm          nodeFinanceStaff    = new NodeSolarStaffVm();
                nodeFinanceStaff.OnSelectedNode     += OnSelectedNodeWork;
                nodeFinance.ChildNodes.Add(nodeFinanceStaff);

                nodeMain.ChildNodes.Add(nodeFinance);
            }

            // The root is expanded and added to the container only after all groups are attached.
            nodeMain.IsExpanded                         = true;
            NetworkAvailable.Nodes.Add(nodeMain);
        }

        private void OnSelectedNodeWork(NodeVm node)
        {
            // The current panel is read once; each branch compares its type with the panel type
            // the node needs.
            Panels.WorkPanelVm?  workPanelContent       = m_parentContent.WorkPanelContent;

            // Branches are tried in order, and is also matches derived classes, so a node class
            // deriving from one tested earlier would take that earlier branch.
            if (node is NodeUsersVm)
            {
                // Keeping a panel of the right type preserves its instance; it is still
                // reinitialized at the end.
                if (!(workPanelContent is Panels.WorkPanelUsersVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelUsersVm(m_parentContent);
                }
            }
            else if (node is NodeWorkersVm)
            {
                if (!(workPanelContent is Panels.WorkPanelWorkersVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelWorkersVm(m_parentContent);
                }
            }
            else if (node is NodeFilesVm)
            {
                if (!(workPanelContent is Panels.WorkPanelFilesVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelFilesVm(m_parentContent);
                }
            }
            else if (node is NodeAdminVm)
            {
                if (!(workPanelContent is Panels.WorkPanelAdminVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelAdminVm(m_parentContent);
                }
            }
            else if (node is NodeMainVm)
            {
                if (!(workPanelContent is Panels.WorkPanelMainVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelMainVm(m_parentContent);
                }
            }
            else if (node is NodeMobileVm)
            {
                if (!(workPanelContent is Panels.WorkPanelMobileVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelMobileVm(m_parentContent);
                }
            }
            else if (node is NodeNewsVm)
            {
                if (!(workPanelContent is Panels.WorkPanelNewsVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelNewsVm(m_parentContent);
                }
            }
            else if (node is NodeCatalogsVm)
            {
                if (!(workPanelContent is Panels.WorkPanelCatalogsVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelCatalogsVm(m_parentContent);
                }
            }
            else if (node is NodeTradeVm)
            {
                if (!(workPanelContent is Panels.WorkPanelTradeVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelTradeVm(m_parentContent);
                }
            }
            else if (node is NodeArticlesVm)
            {
                if (!(workPanelContent is Panels.WorkPanelArticlesVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelArticlesVm(m_parentContent);
                }
            }
            else if (node is NodeProductsVm)
            {
                if (!(workPanelContent is Panels.WorkPanelProductsVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelProductsVm(m_parentContent);
                }
            }
            else if (node is NodeSellingsVm)
            {
                if (!(workPanelContent is Panels.WorkPanelSellingsVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelSellingsVm(m_parentContent);
                }
            }
            else if (node is NodeFinanceVm)
            {
                if (!(workPanelContent is Panels.WorkPanelFinanceVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelFinanceVm(m_parentContent);
                }
            }
            else if (node is NodeSolarStaffVm)
            {
                if (!(workPanelContent is Panels.WorkPanelSolarStaffVm))
                {
                    m_parentContent.WorkPanelContent    = new Panels.WorkPanelSolarStaffVm(m_parentContent);
                }
            }
            else
            {
                // Unmatched node types get a new base WorkPanelVm every time, with no check of the
                // current panel.
                m_parentContent.WorkPanelContent        = new Panels.WorkPanelVm(m_parentContent);

            }

            // Runs on every selection, for a new panel or a kept one. Example: choosing the
            // products node twice creates one WorkPanelProductsVm and loads it; the second click
            // keeps it, rereads the list and clears its selection.
            m_parentContent.WorkPanelContent.ViewContentInitialize(node);
        }

    }
}
