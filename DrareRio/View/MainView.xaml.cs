using System.Windows;
using DrareRio.ViewModel;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for MainView.xaml
    /// </summary>
    public partial class MainView : Window
    {
        public MainView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The login dialog opens once the main window has loaded.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as MainViewModel)?.WindowLoadedCommand.Execute(null);
        }

        private void Window_Unloaded(object sender, RoutedEventArgs e)
        {
            (DataContext as MainViewModel)?.WindowUnloadedCommand.Execute(null);
        }
    }
}
