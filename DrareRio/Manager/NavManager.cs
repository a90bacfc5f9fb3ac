using System.Windows;
using Caliburn.Micro;

namespace DrareRio.Manager
{
    /// <summary>
    /// Service that allows us to get access and show new windows as other windows or a tooltips.
    /// </summary>
    public class NavManager
    {
        private static NavManager _instance;

        /// <summary>
        /// Instance of <see cref="NavManager"/>
        /// </summary>
        public static NavManager Instance => _instance ?? (_instance = new NavManager());

        /// <summary>
        /// Resolved when the instance is first created, so the Caliburn.Micro container must
        /// already be configured by then.
        /// </summary>
        private IWindowManager _windowManager = IoC.Get<IWindowManager>();

        /// <summary>
        /// A private constructor forces all access through Instance.
        /// </summary>
        private NavManager() {}

        /// <summary>
        /// Shows a new window with passed ViewModel 
        /// </summary>
        public void ShowWindow(object rootModel)
        {
            // The returned task is not awaited, so this returns without waiting for the window.
            _windowManager.ShowWindowAsync(rootModel);
        }

        /// <summary>
        /// Shows a new dialog
        /// </summary>
        public bool? ShowDialog(object rootModel)
        {
            // .Result blocks the calling thread until the dialog closes and its result is known.
            return _windowManager.ShowDialogAsync(rootModel).Result;
        }

        /// <summary>
        /// Shows a new popup
        /// </summary>
        public void ShowPopup(object rootModel)
        {
            _windowManager.ShowPopupAsync(rootModel);
        }
    }
}
