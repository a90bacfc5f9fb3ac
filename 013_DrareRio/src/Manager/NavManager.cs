/*
 * Singleton wrapper around one Caliburn.Micro WindowManager. ShowWindow opens a non-modal window
 * for the given view model, and ShowDialog opens a modal one and returns its dialog result.
 */
using Caliburn.Micro;

namespace DrareRio.Manager
{
    public class NavManager
    {
        private static readonly NavManager _instance = new NavManager();

        private NavManager()
        {
        }

        public static NavManager Instance
        {
            get
            {
                return _instance;
            }
        }

        public void ShowWindow(object rootModel) => _window_manager.ShowWindow(rootModel);
        public bool? ShowDialog(object rootModel) => _window_manager.ShowDialog(rootModel);
        public void ShowPopup(object rootModel) { return; }

        private readonly IWindowManager _window_manager = new WindowManager();
    }
}
