// Stand-in for the CoreWpf library's DelegateCommand: only the members Teltatro calls.
using System;
using System.Reflection;
using System.Windows.Input;

namespace CoreWpf.Commands
{
    /// <summary>
    /// ICommand over an execute action and a can-execute test. Where WPF is loaded, listeners are
    /// also hooked to CommandManager.RequerySuggested, so the view re-queries CanExecute on input.
    /// </summary>
    public class DelegateCommand<T> : ICommand
    {
        private static readonly EventInfo RequerySuggested = Type.GetType(
            "System.Windows.Input.CommandManager, PresentationCore, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35")?.GetEvent("RequerySuggested");

        private readonly Action<T> _execute;
        private readonly Func<T, bool> _canExecute;
        private EventHandler _canExecuteChanged;

        public DelegateCommand(Action<T> execute, Func<T, bool> canExecute = null)
        {
            _execute = execute ?? throw new ArgumentNullException(nameof(execute));
            _canExecute = canExecute;
        }

        public event EventHandler CanExecuteChanged
        {
            add { _canExecuteChanged += value; RequerySuggested?.AddEventHandler(null, value); }
            remove { _canExecuteChanged -= value; RequerySuggested?.RemoveEventHandler(null, value); }
        }

        public bool CanExecute(object parameter) => _canExecute == null || _canExecute((T)parameter);

        public void Execute(object parameter) => _execute((T)parameter);

        public void RaiseCanExecuteChanged() => _canExecuteChanged?.Invoke(this, EventArgs.Empty);
    }
}
