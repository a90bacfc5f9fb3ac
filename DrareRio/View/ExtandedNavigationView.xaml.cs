/*
 * Turns menu picks into view model calls. A left press on the expand button opens the control's
 * context menu, and each menu item's click handler casts DataContext to
 * ExtandedNavigationViewModel and calls one matching parameterless method. The control keeps no
 * state of its own, so the handlers need no particular call order, and the view model decides what
 * each action actually does.
 */
using DrareRio.ViewModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DrareRio.View
{
    public partial class ExtandedNavigationView : UserControl
    {
        /// <summary>
        /// InitializeComponent creates the elements declared in the markup, including the
        /// contextMenu field read when the expand button is pressed, so it must run before any
        /// handler fires.
        /// </summary>
        public ExtandedNavigationView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// A ContextMenu attached to an element opens on right click by default. Setting IsOpen
        /// here opens it on a left click as well.
        /// </summary>
        private void ExpandButton_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // e.Handled is left false, so the mouse event keeps routing to parent elements after
            // the menu opens.
            this.contextMenu.IsOpen = true;
        }

        /// <summary>
        /// Each menu handler looks up the view model when the click happens, so a DataContext set
        /// or replaced after load is still used.
        /// </summary>
        private void ShutDownItem_Click(object sender, RoutedEventArgs e)
        {
            // A DataContext that is not an ExtandedNavigationViewModel turns the click into a
            // silent no-op. CylinderView throws on load in that case instead.
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
                vm.Shutdown();
        }

        private void LogoutItem_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            // The null check also covers a DataContext of null, since the as cast yields null in
            // that case too.
            if (vm != null)
            {
                vm.Logout();
            }
        }

        private void RebootItem_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.Reboot();
            }

        }

        private void RestoreItem_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.Restore();
            }
        }

        private void BackupItem_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.Backup();
            }
        }

        /// <summary>
        /// No handler catches exceptions, so anything the view model method throws propagates out
        /// of the click handler.
        /// </summary>
        private void SelectDoorFileItem_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.SelectDoorFile();
            }
        }

        private void GetLogs_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.GetLog();
            }
        }

        private void ConfigLogs_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.ConfigLog();
            }
        }

        private void OpenAPILogs_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.OpenAPILogs();
            }

        }

        private void SystemInfo_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.SystemInfo();
            }
        }

        private void ConfigureRFNM_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.ConfigureRFNM();
            }
        }
        /// <summary>
        /// None of the handlers read sender or e, so the action that runs depends only on which
        /// view model method the handler calls.
        /// </summary>
        private void Language_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as ExtandedNavigationViewModel;
            if (vm != null)
            {
                vm.Language();
            }
        }
    }
}
