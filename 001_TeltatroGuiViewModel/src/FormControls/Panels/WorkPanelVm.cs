/*
 * Base view model for the work panels and for switching between them. It keeps the owning
 * WorkManagementVm. Its ClickOpenContent command turns a panel name into an EPanelType, builds the
 * matching panel subclass and sets it as the owner's WorkPanelContent. The new content is then
 * initialized with a null node, so a panel opened this way receives null. Subclasses override
 * ViewContentInitialize to load their data, while the base version does nothing.
 */
using System;
using System.Windows.Input;
using CoreWpf.Commands;
using CoreWpf.Converters;
using Teltatro.Gui.ViewModel.Dialogs;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Gui.ViewModel.Services;
using Teltatro.Gui.ViewModel.Windows;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    /// <summary>
    /// модель представления панели по умолчанию
    /// </summary>
    public class WorkPanelVm : SteuerElementBase, IViewContent
    {
        #region - Внутренние переменные -

        /// <summary>
        /// Owner whose WorkPanelContent is replaced when another panel is chosen. It is passed
        /// unchanged to every new panel.
        /// </summary>
        private WorkManagementVm m_parentContent;
        private DelegateCommand<object> _mClickOpenContent;
        #endregion

        #region - Конструкторы  -

        public WorkPanelVm(WorkManagementVm parentContent)
        {
            m_parentContent = parentContent;
        }

        #endregion

        #region - Открытые методы  -
        /// <summary>
        /// Empty by default. The plain panel built by the default case has nothing to load.
        /// </summary>
        public virtual void ViewContentInitialize(NodeVm node)
        {
        }
        #endregion

        #region - Внутренние методы  -
        #region - Команды  -

        /// <summary>
        /// команда на открытие на диалогового окна 
        /// </summary>
        public ICommand ClickOpenContent
        {
            get
            {
                // Lazy creation: the first read builds the command, and later reads return the
                // same instance.
                if (_mClickOpenContent == null)
                    _mClickOpenContent = new DelegateCommand<object>(OkExecute, OkCanExecute);
                return _mClickOpenContent;
            }
        }
        private bool OkCanExecute(object obj)
        {
            return true;
        }
        private void OkExecute(object obj)
        {
            // The command parameter's text is parsed as an enum member name. For example, "News"
            // gives EPanelType.News. Text that matches no member name or number makes Enum.Parse
            // throw ArgumentException, and a null parameter fails on ToString.
            EPanelType type = (EPanelType)Enum.Parse(typeof(EPanelType), obj.ToString());
            OpenContent(type);
        }
        #endregion
        private void OpenContent(EPanelType typ)
        {
            // Every panel built here gets the same owner, so the new panel can in turn switch to
            // another panel.
            switch (typ)
            {
                case EPanelType.Users:
                    m_parentContent.WorkPanelContent = new WorkPanelUsersVm(m_parentContent);
                    break;
                case EPanelType.Workers:
                    m_parentContent.WorkPanelContent = new WorkPanelWorkersVm(m_parentContent);
                    break;
                case EPanelType.Files:
                    m_parentContent.WorkPanelContent = new WorkPanelFilesVm(m_parentContent);
                    break;
                case EPanelType.Admin:
                    m_parentContent.WorkPanelContent = new WorkPanelAdminVm(m_parentContent);
                    break;
                case EPanelType.Main:
                    m_parentContent.WorkPanelContent = new WorkPanelMainVm(m_parentContent);
                    break;
                case EPanelType.Mobile:
                    m_parentContent.WorkPanelContent = new WorkPanelMobileVm(m_parentContent);
                    break;
                case EPanelType.News:
                    m_parentContent.WorkPanelContent = new WorkPanelNewsVm(m_parentContent);
                    break;
                case EPanelType.Catalogs:
                    m_parentContent.WorkPanelContent = new WorkPanelCatalogsVm(m_parentContent);
                    break;
                case EPanelType.Trade:
                    m_parentContent.WorkPanelContent = new WorkPanelTradeVm(m_parentContent);
                    break;
                case EPanelType.TradeArticles:
                    m_parentContent.WorkPanelContent = new WorkPanelArticlesVm(m_parentContent);
                    break;
                case EPanelType.TradeProducts:
                    m_parentContent.WorkPanelContent = new WorkPanelProductsVm(m_parentContent);
                    break;
                case EPanelType.TradeSelling:
                    m_parentContent.WorkPanelContent = new WorkPanelSellingsVm(m_parentContent);
                    break;
                case EPanelType.Finance:
                    m_parentContent.WorkPanelContent = new WorkPanelFinanceVm(m_parentContent);
                    break;
                // Any other value falls back to the plain base panel.
                default:
                    m_parentContent.WorkPanelContent = new WorkPanelVm(m_parentContent);

                    break;
            }
            // Initialization runs only after the owner's content has been replaced, and it is
            // passed null as the node.
            m_parentContent.WorkPanelContent.ViewContentInitialize(null);
        }
        #endregion
    }
}
