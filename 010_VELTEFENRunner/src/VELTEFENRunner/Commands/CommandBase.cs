/*
 * Base class for the app's ICommand implementations. CanExecute returns true unless a subclass
 * overrides it, each subclass supplies Execute, and cli is a public field that subclasses fill for
 * error logging.
 */
using System;
using System.Windows.Input;
using wcfDataService;

namespace VELTEFENRunner.Commands
{
    public abstract class CommandBase : ICommand
    {
        public VELTEFENDataServiceClient cli;
        public event EventHandler? CanExecuteChanged;

        public virtual bool CanExecute(object? parameter)
        {
            return true;
        }

        public abstract void Execute(object? parameter);

        protected void OnCanExecutedChanged()
        {
            CanExecuteChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
