namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class RetroactiveReversePaymentView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the RetroactiveReversePaymentViewModel set as its DataContext.
        /// </summary>
        public RetroactiveReversePaymentView()
        {
            InitializeComponent();
        }
    }
}
