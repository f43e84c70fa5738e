using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl
{
    /// <summary>
    /// Base of the tab commands that await the library: they call it and show the outcome in the
    /// header bar.
    /// </summary>
    public abstract class TabControlCommonAsyncCommand : AsyncCommandBase
    {
        protected TabControlCommonAsyncCommand(HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
        {
            HeaderBar = headerBarViewModel;
            JalreraLib = jalreraLib;
        }

        protected HeaderBarViewModel HeaderBar { get; }

        protected JalreraLibApi JalreraLib { get; }
    }
}
