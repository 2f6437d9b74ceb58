/*
 * An abstract progress view model with a protected constructor, and two sealed variants, solid and
 * dotted, neither of which holds any state.
 */
using CoreWpf.Commands;

namespace Teltatro.Gui.ViewModel.FormControls
{
    public abstract class CircleProgressVm
    {

        protected CircleProgressVm()
        {
        }
    }

    public sealed class CircleProgressSolidVm : CircleProgressVm
    {
        public CircleProgressSolidVm()
        { }
    }

    public sealed class CircleProgressDottedVm : CircleProgressVm
    {
        public CircleProgressDottedVm()
        { }
    }
}
