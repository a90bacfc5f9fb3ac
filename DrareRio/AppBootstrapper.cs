using System.Windows;
using Caliburn.Micro;
using DrareRio.Manager;
using DrareRio.ViewModel;

namespace DrareRio
{
    /// <summary>
    /// Starts the app: App.xaml creates it as a resource, Initialize runs Configure and hooks
    /// OnStartup to the application's start.
    /// </summary>
    public class AppBootstrapper : BootstrapperBase
    {
        public AppBootstrapper()
        {
            Initialize();
        }

        /// <summary>
        /// The view models live in DrareRio.ViewModel(.Popups), their views in DrareRio.View(.Popups).
        /// </summary>
        protected override void Configure()
        {
            ViewLocator.AddSubNamespaceMapping("DrareRio.ViewModel", "DrareRio.View");
        }

        /// <summary>
        /// Reads the command line (-a/--apilogs) before the main window, whose loading shows the
        /// login dialog.
        /// </summary>
        protected override void OnStartup(object sender, StartupEventArgs e)
        {
            ArgumentManager.Instance.Init(e.Args);
            DisplayRootViewFor<MainViewModel>();
        }
    }
}
