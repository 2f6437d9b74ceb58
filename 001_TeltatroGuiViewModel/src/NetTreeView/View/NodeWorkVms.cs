using System.Configuration;
using CoreWpf.Converters;

namespace Teltatro.Gui.ViewModel.NetTreeView.View
{
    /// <summary>
    /// Administration branch; opens WorkPanelAdminVm.
    /// </summary>
    public class NodeAdminVm : NodeVm
    {
        public NodeAdminVm()
        {
            this.Icon = EPanelType.Admin;
            this.Caption = "Администрирование";
        }
    }

    /// <summary>
    /// Workers list; opens WorkPanelWorkersVm.
    /// </summary>
    public class NodeWorkersVm : NodeVm
    {
        public NodeWorkersVm()
        {
            this.Icon = EPanelType.Workers;
            this.Caption = "Сотрудники";
        }
    }

    /// <summary>
    /// Mobile branch; its panel asks the rig service at NetworkAddress.
    /// </summary>
    public class NodeMobileVm : NodeVm
    {
        public NodeMobileVm()
        {
            this.Icon = EPanelType.Mobile;
            this.Caption = "Мобильное приложение";
            // The rig service's address comes from the exe's App.config (RigAddress).
            this.NetworkAddress = ConfigurationManager.AppSettings["RigAddress"] ?? "127.0.0.1";
        }

        public string NetworkAddress { get; set; }
    }

    /// <summary>
    /// Users of the mobile app; opens WorkPanelUsersVm.
    /// </summary>
    public class NodeUsersVm : NodeVm
    {
        public NodeUsersVm()
        {
            this.Icon = EPanelType.Users;
            this.Caption = "Пользователи";
        }
    }

    /// <summary>
    /// File storage; opens WorkPanelFilesVm.
    /// </summary>
    public class NodeFilesVm : NodeVm
    {
        public NodeFilesVm()
        {
            this.Icon = EPanelType.Files;
            this.Caption = "Файлы";
        }
    }

    /// <summary>
    /// News; opens WorkPanelNewsVm.
    /// </summary>
    public class NodeNewsVm : NodeVm
    {
        public NodeNewsVm()
        {
            this.Icon = EPanelType.News;
            this.Caption = "Новости";
        }
    }

    /// <summary>
    /// Catalogs; opens WorkPanelCatalogsVm.
    /// </summary>
    public class NodeCatalogsVm : NodeVm
    {
        public NodeCatalogsVm()
        {
            this.Icon = EPanelType.Catalogs;
            this.Caption = "Каталоги";
        }
    }

    /// <summary>
    /// Trade branch; opens WorkPanelTradeVm.
    /// </summary>
    public class NodeTradeVm : NodeVm
    {
        public NodeTradeVm()
        {
            this.Icon = EPanelType.Trade;
            this.Caption = "Торговля";
        }
    }

    /// <summary>
    /// Articles; opens WorkPanelArticlesVm.
    /// </summary>
    public class NodeArticlesVm : NodeVm
    {
        public NodeArticlesVm()
        {
            this.Icon = EPanelType.TradeArticles;
            this.Caption = "Артикулы";
        }
    }

    /// <summary>
    /// Products; opens WorkPanelProductsVm.
    /// </summary>
    public class NodeProductsVm : NodeVm
    {
        public NodeProductsVm()
        {
            this.Icon = EPanelType.TradeProducts;
            this.Caption = "Товары";
        }
    }

    /// <summary>
    /// Sales; opens WorkPanelSellingsVm.
    /// </summary>
    public class NodeSellingsVm : NodeVm
    {
        public NodeSellingsVm()
        {
            this.Icon = EPanelType.TradeSelling;
            this.Caption = "Продажи";
        }
    }

    /// <summary>
    /// Finance branch; opens WorkPanelFinanceVm.
    /// </summary>
    public class NodeFinanceVm : NodeVm
    {
        public NodeFinanceVm()
        {
            this.Icon = EPanelType.Finance;
            this.Caption = "Финансы";
        }
    }

    /// <summary>
    /// Staff under finance; opens WorkPanelSolarStaffVm.
    /// </summary>
    public class NodeSolarStaffVm : NodeVm
    {
        public NodeSolarStaffVm()
        {
            this.Icon = EPanelType.Finance;
            this.Caption = "Персонал";
        }
    }
}
