namespace Connection.Layer.Csharp.Demo.src.Commands
{
    /// <summary>
    /// A command whose work is awaited; the button returns at once and the result arrives later.
    /// </summary>
    public abstract class AsyncCommandBase : CommandBase
    {
        public override async void Execute(object? parameter)
        {
            await ExecuteAsync(parameter);
        }

        public abstract Task ExecuteAsync(object? parameter);
    }
}
