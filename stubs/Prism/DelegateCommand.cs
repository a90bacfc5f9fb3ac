// Stands in for Prism's Prism.Commands.DelegateCommand (Prism is not served): the one member DrareRio
// calls, new DelegateCommand(Action), as an ICommand that runs the action and is always executable.
using System;
using System.Windows.Input;

namespace Prism.Commands
{
    public class DelegateCommand : ICommand
    {
        readonly Action _ExecuteMethod;

        public DelegateCommand(Action executeMethod)
        {
            _ExecuteMethod = executeMethod ?? throw new ArgumentNullException(nameof(executeMethod));
        }

        // Always executable, so the event is never raised.
        public event EventHandler CanExecuteChanged { add { } remove { } }

        public bool CanExecute(object parameter) => true;

        public void Execute(object parameter) => _ExecuteMethod();
    }
}
