namespace Teltatro.Pool.DBPool
{
    /// <summary>
    /// Provides static methodes for establish connection to SQL server.
    /// </summary>
    public static class Constants
    {
        #region 
        /// <summary>
        /// These values match those set directly in DBHelper.InitConnection; changing them here
        /// does not affect the connection used.
        /// </summary>
        public const string GStr_DataSource = "db.example";

        public const string GStr_UserID = "<user-id>";
        public const string GStr_Password = "<password>";
        public const string GStr_InitialCatalog = "<database>";
        #endregion
        /// <summary>
        /// Must be set before any CPoolUsers call, since every query reads its connection from
        /// here.
        /// </summary>
        public static DBHelper? G_DBPool;
    }
}
