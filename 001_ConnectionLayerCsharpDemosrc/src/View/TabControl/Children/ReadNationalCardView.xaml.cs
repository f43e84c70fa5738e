/*
 * WPF user control whose code-behind adds no logic beyond building its layout.
 */
using Connection.Layer.Csharp.Demo.src.Home;

namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class ReadNationalCardView : System.Windows.Controls.UserControl

    {
        public ReadNationalCardView()
        {
            // Builds the elements declared in the matching XAML markup; they exist only after this
            // call.
            InitializeComponent();
        }
    }
    
}
