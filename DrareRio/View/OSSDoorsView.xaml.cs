/*
 * Code-behind for the OSS doors panel: Loaded and Unloaded each run the matching command on the
 * OSSDoorsViewModel in DataContext.
 */
using System.Windows;
using System.Windows.Controls;
using DrareRio.ViewModel;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for OSSDoorsView.xaml
    /// </summary>
    public partial class OSSDoorsView : UserControl
    {
        public OSSDoorsView()
        {
            InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as OSSDoorsViewModel)?.WindowLoadedCommand.Execute(null);
        }

        /// <summary>
        /// WPF can raise Loaded and Unloaded more than once, for example when the control leaves
        /// and re-enters the visual tree. The two commands can therefore run repeatedly in pairs.
        /// </summary>
        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            (DataContext as OSSDoorsViewModel)?.WindowUnLoadedCommand.Execute(null);
        }
    }
}
