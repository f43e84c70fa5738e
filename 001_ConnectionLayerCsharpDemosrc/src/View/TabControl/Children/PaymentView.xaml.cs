namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class PaymentView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the PaymentViewModel set as its DataContext.
        /// </summary>
        public PaymentView()
        {
            InitializeComponent();
        }
    }
}
