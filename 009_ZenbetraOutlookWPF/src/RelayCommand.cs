/*
 * Wraps delegates as a WPF command: Execute passes its parameter to the supplied action, and
 * CanExecute asks the optional predicate, treating a missing one as always enabled.
 */
using System;
using System.Windows.Input;

namespace Zenbetra.Outlook.WPF
{
    public class RelayCommand : ICommand
    {
        private Action<object> execute;

        private Func<object, bool> canExecute;

        /// <summary>
        /// Subscribers are attached to CommandManager.RequerySuggested, so WPF decides when bound
        /// controls re-check CanExecute.
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public RelayCommand(Action<object> execute, Func<object, bool> canExecute = null)
        {
            this.execute = execute;
            this.canExecute = canExecute;
        }

        public bool CanExecute(object parameter)
        {
            return this.canExecute == null || this.canExecute(parameter);
        }

        public void Execute(object parameter)
        {
            this.execute(parameter);
        }

    }
}
