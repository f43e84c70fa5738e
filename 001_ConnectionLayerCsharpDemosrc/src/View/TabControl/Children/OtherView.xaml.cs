namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class OtherView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the OtherViewModel set as its DataContext.
        /// </summary>
        public OtherView()
        {
            InitializeComponent();
        }
    }
}
