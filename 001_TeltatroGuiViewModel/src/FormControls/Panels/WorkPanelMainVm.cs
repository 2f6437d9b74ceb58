/*
 * Main panel view model. Initialization does nothing, and its single bindable property reports a
 * constant value.
 */
using System.Collections.Generic;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Shared;


namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    /// <summary>
    /// модель представления главной панели
    /// </summary>
    public class WorkPanelMainVm:WorkPanelVm
    {
        #region - Внутренние переменные -

        private List<CUser> m_Rigs;
        #endregion

        #region - Конструкторы  -
        public WorkPanelMainVm(WorkManagementVm parentContent)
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
            
        }
        #endregion

        #region - Внутренние методы  -

        /// <summary>
        /// The getter returns 0 whatever is assigned. The setter stores nothing and only raises a
        /// change notification, so bound views re-read the property.
        /// </summary>
        public double PowerRigsConsumption
        {
            get { return 0; }
            set
            {
               
                OnPropertyChanged();
            }
        }
        #endregion


    }
}
