namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class DllView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the DllViewModel set as its DataContext.
        /// </summary>
        public DllView()
        {
            InitializeComponent();
        }
    }
}
