using System.ComponentModel;
using System.Runtime.CompilerServices;
using Teltatro.Gui.ViewModel.Content;

namespace Teltatro.Gui.ViewModel
{
    /// <summary>
    /// Base of every view model: change notification for the bindings, the key under which Lingu
    /// registers the instance, and the supplier of its translated texts.
    /// </summary>
    public class SteuerElementBase : INotifyPropertyChanged
    {
        /// <summary>
        /// A field, since Lingu.Register writes the instance's key back by ref.
        /// </summary>
        public long LinguInstanceKey;

        private ContentSupplier _mContentSupplier;

        public event PropertyChangedEventHandler PropertyChanged;

        public ContentSupplier ContentSupplier
        {
            get => _mContentSupplier;
            set
            {
                _mContentSupplier = value;
                OnPropertyChanged(nameof(ContentSupplier));
            }
        }

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
