using Teltatro.Shared;

namespace Teltatro.Globals
{
    /// <summary>
    /// Program-wide state.
    /// </summary>
    public static class GDeclare
    {
        /// <summary>
        /// The worker signed in through the login dialog; its roles decide the work tree.
        /// </summary>
        public static CWorker GWorkerLogined;
    }
}
