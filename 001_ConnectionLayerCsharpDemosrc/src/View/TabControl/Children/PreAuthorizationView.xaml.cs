namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class PreAuthorizationView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the PreAuthorizationViewModel set as its DataContext.
        /// </summary>
        public PreAuthorizationView()
        {
            InitializeComponent();
        }
    }
}
