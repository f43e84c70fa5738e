using System.Windows;

namespace Connection.Layer.Csharp.Demo.src.Home
{
    /// <summary>
    /// The demo application: opens the main window at start.
    /// </summary>
    public partial class App : Application
    {
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            new MainWindow().Show();
        }
    }
}
