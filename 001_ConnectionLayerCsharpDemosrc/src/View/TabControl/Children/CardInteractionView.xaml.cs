namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class CardInteractionView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the CardInteractionViewModel set as its DataContext.
        /// </summary>
        public CardInteractionView()
        {
            InitializeComponent();
        }
    }
}
