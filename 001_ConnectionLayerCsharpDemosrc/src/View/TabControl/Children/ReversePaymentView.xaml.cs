namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class ReversePaymentView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the ReversePaymentViewModel set as its DataContext.
        /// </summary>
        public ReversePaymentView()
        {
            InitializeComponent();
        }
    }
}
