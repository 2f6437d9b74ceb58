// Stand-in for the CoreWpf library's EPanelType: the members Teltatro names.
namespace CoreWpf.Converters
{
    /// <summary>
    /// Panel kinds; tree nodes carry one as their icon and ClickOpenContent opens a panel by name.
    /// </summary>
    public enum EPanelType
    {
        Main,
        Admin,
        Workers,
        Mobile,
        Users,
        Files,
        News,
        Catalogs,
        Trade,
        TradeArticles,
        TradeProducts,
        TradeSelling,
        Finance,
        NewUser,
        UserList
    }
}
