using System;
using System.Windows.Input;

namespace LicenseUtility.GUI
{
    /// <summary>
    /// Command bound by the pages: runs the given action; without a predicate it can always run.
    /// OnCanExecuteChanged tells the bound controls to ask CanExecute again.
    /// </summary>
    public class MVVMCommand : ICommand
    {
        private readonly Action<object> execute;
        private readonly Predicate<object> canExecute;

        public event EventHandler CanExecuteChanged;

        public MVVMCommand(Action<object> execute, Predicate<object> canExecute = null)
        {
            this.execute = execute;
            this.canExecute = canExecute;
        }

        public bool CanExecute(object parameter)
        {
            return canExecute == null || canExecute(parameter);
        }

        public void Execute(object parameter)
        {
            execute(parameter);
        }

        public void OnCanExecuteChanged()
        {
            CanExecuteChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
