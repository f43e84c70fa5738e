namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class RefundView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the RefundViewModel set as its DataContext.
        /// </summary>
        public RefundView()
        {
            InitializeComponent();
        }
    }
}
