namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class TotalsView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the TotalsViewModel set as its DataContext.
        /// </summary>
        public TotalsView()
        {
            InitializeComponent();
        }
    }
}
