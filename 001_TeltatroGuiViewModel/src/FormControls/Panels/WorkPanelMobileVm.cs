/*
 * Mobile panel view model. On initialization it builds a ServerExecuterCommand of type
 * NodeType.PanelRig, aims it at the network address of the given NodeMobileVm, adds the parameter
 * TYP=GPU and executes it. It creates m_Rig only when the reply is long enough, then assigns
 * PowerRigConsumption, whose getter always returns 0.
 */
using Teltatro.Gui.ViewModel.NetTreeView.View;
using static Teltatro.Pool.Globals.Declare;
using Teltatro.Pool.Server;
using Teltatro.Shared;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    /// <summary>
    /// модель представления панели
    /// </summary>
    public class WorkPanelMobileVm : WorkPanelVm
    {
        #region - Внутренние переменные -

        private CUser m_Rig;
        #endregion

        #region - Конструкторы  -

        public WorkPanelMobileVm(WorkManagementVm parentContent)
            : base(parentContent)
        {
        }

        #endregion

        #region - Открытые методы  -

        /// <summary>
        /// метод инициализации класса
        /// </summary>
        /// <param name="node"></param>
        public override void ViewContentInitialize(NodeVm node)
        {
            // Requires a NodeMobileVm, because its NetworkAddress is read on the next lines.
            NodeMobileVm nodeMobile = (NodeMobileVm)node;
            ServerExecuterCommand command = new ServerExecuterCommand(NodeType.PanelRig);
            command.Compositer.NetworkAddress = nodeMobile.NetworkAddress;

            command.Compositer.AddParameter("TYP", "GPU");
            var res = command.Exec();
            // m_Rig is created only when the reply's Length is above 10. For example, a reply of
            // length 10 leaves m_Rig unchanged.
            if (res.Length > 10)
            {
                m_Rig = new CUser();
            }
            // The assignment only raises PropertyChanged, so bound views refresh this value.
            PowerRigConsumption  = 0;
        }


        #endregion

        #region - Внутренние методы  -

        public double PowerRigConsumption
        {
            get
            {
                return 0;
            }
            set
            {
                OnPropertyChanged();

            }
        }
        #endregion
    }
}
