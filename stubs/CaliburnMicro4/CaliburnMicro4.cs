// Stands in for the Caliburn.Micro 4.x calls that DrareRio makes, on the served Caliburn.Micro 2.0.2
// (the only version served), which has them in their synchronous 2.x form only: a screen's
// TryCloseAsync and OnPropertyChanged of a property name, and the window manager's
// ShowWindowAsync, ShowDialogAsync and ShowPopupAsync. Each makes the 2.0.2 call and hands back a
// finished task, so that a caller reading .Result gets the dialog's result once it has closed.
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Caliburn.Micro;

namespace Caliburn.Micro
{
    public static class WindowManagerExtensions
    {
        public static Task ShowWindowAsync(this IWindowManager windowManager, object rootModel, object context = null, IDictionary<string, object> settings = null)
        {
            windowManager.ShowWindow(rootModel, context, settings);
            return Task.CompletedTask;
        }

        public static Task<bool?> ShowDialogAsync(this IWindowManager windowManager, object rootModel, object context = null, IDictionary<string, object> settings = null)
        {
            return Task.FromResult(windowManager.ShowDialog(rootModel, context, settings));
        }

        public static Task ShowPopupAsync(this IWindowManager windowManager, object rootModel, object context = null, IDictionary<string, object> settings = null)
        {
            windowManager.ShowPopup(rootModel, context, settings);
            return Task.CompletedTask;
        }
    }
}

// The view models call TryCloseAsync and OnPropertyChanged unqualified, as members of their base
// class. This Screen stands in the view models' own namespace, so that their base class "Screen"
// names it rather than Caliburn.Micro.Screen.
namespace DrareRio.ViewModel
{
    public class Screen : Caliburn.Micro.Screen
    {
        public Task TryCloseAsync(bool? dialogResult = null)
        {
            TryClose(dialogResult);
            return Task.CompletedTask;
        }

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            NotifyOfPropertyChange(propertyName);
        }
    }
}
