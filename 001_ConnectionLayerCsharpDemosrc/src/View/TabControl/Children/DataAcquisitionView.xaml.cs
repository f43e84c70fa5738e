namespace Connection.Layer.Csharp.Demo.src.View.TabControl.Children
{
    public partial class DataAcquisitionView : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Holds no logic; the view binds to the DataAcquisitionViewModel set as its DataContext.
        /// </summary>
        public DataAcquisitionView()
        {
            InitializeComponent();
        }
    }
}
