using Caliburn.Micro;
using System.Windows;

namespace DrareRio.ViewModel.Popups
{
    /// <summary>
    /// Dynamic object used for confirmation to delete an user
    /// </summary>
    public class ConfirmationBoxViewModel : Screen
    {

        /// <summary>
        /// All texts start empty rather than null, so bindings show nothing until they are set.
        /// </summary>
        public string MainTitle { get; set; } = "";

        public string MainText { get; set; } = "";

        public string ConfirmationText { get; set; } = "";

        public string SubTitle { get; set; } = "";

        public string ConfirmationMsg { get; set; } = "";

        public void Confirm() { }
    }
}
