using System.ComponentModel;

namespace Connection.Layer.Csharp.Demo.src.ViewModel
{
    /// <summary>
    /// Base of the view models: tells the bound view that a property changed.
    /// </summary>
    public class ViewModelBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
