using System.Windows.Input;

namespace Connection.Layer.Csharp.Demo.src.Commands
{
    /// <summary>
    /// A command that can always run; subclasses say what running it does.
    /// </summary>
    public abstract class CommandBase : ICommand
    {
        public event EventHandler? CanExecuteChanged;

        public bool CanExecute(object? parameter)
        {
            return true;
        }

        public abstract void Execute(object? parameter);
    }
}
