/*
 * Caliburn.Micro screen for a language-choice popup, exposing a string-keyed language dictionary,
 * the selected pair, a flag brush, and Apply and Cancel actions for the view.
 */
using Caliburn.Micro;
using System.Collections.Generic;
using DrareRio.Bank;
using System.Windows;
using System.Resources;
using DrareRio.Properties;
using DrareRio.Resources;
using System.Windows.Media;

namespace DrareRio.ViewModel.Popups
{
    public class ChangeLanguagePopupViewModel : Screen
    {
        public Dictionary<string, string> LanguageList { get; }

        public KeyValuePair<string, string> SelectedLanguge
        {
            get => default;
            set
            {
            }
        }

        public DrawingBrush Flag { get; }

        public void Apply()
        {

        }

        public void Cancel()
        {

        }
    }
}
