/*
 * Offers a fixed set of four cultures and preselects the one Properties.Resources currently uses,
 * or en-US when that culture is not among them. SelectedLanguge drives the computed Flag brush, so
 * its setter also raises notification for Flag. Apply writes the chosen key to
 * Settings.Default.UserCulture and saves it, closing with true only when the key differs from the
 * stored one. Cancel and an unchanged choice both close with false. Nothing here switches the
 * running culture; the code only persists the setting.
 */
using Caliburn.Micro;
using DrareRio.Properties;
using PropertyNames = DrareRio.Properties.ViewModelPropertyNames.ChangeLanguagePopupViewModelPropertyNames;
using DrareRio.Resources;
using System.Collections.Generic;
using System.Windows.Media;

namespace DrareRio.ViewModel.Popups
{
    public class ChangeLanguagePopupViewModel : Screen
    {
        public ChangeLanguagePopupViewModel()
        {
            DisplayName = string.Format("SoltedorPloy - {0}", Properties.Resources.Language);
            // Keys are culture names matched against Resources.Culture.Name and the stored
            // setting; values are the display names, so adding a language needs an entry here and
            // a case in Flag.
            LanguageList = new Dictionary<string, string>();
            LanguageList.Add("en-US", "English");
            LanguageList.Add("fr-FR", "Français");
            LanguageList.Add("de-DE", "German");
            LanguageList.Add("nl-NL", "Dutch");
            // Matching is on the exact culture name, so for example "fr-BE" does not match "fr-FR"
            // and falls back to en-US.
            if (LanguageList.ContainsKey(Properties.Resources.Culture.Name))
            {
                var key = Properties.Resources.Culture.Name;
                SelectedLanguge = new KeyValuePair<string, string>(key, LanguageList.GetValueOrDefault(key));
            }
            else
            {
                var key = "en-US";
                SelectedLanguge = new KeyValuePair<string, string>(key, LanguageList.GetValueOrDefault(key));
            }
        }

        //--------------------------------------------------------------------
        // LanguageList Property
        //--------------------------------------------------------------------    
        private Dictionary<string, string> _LanguageList;
        public Dictionary<string, string> LanguageList
        {
            get { return _LanguageList; }
            private set
            {
                // Equals on a Dictionary compares references, so only assigning a different
                // instance notifies; adding entries to the existing dictionary raises nothing.
                if (Equals(_LanguageList, value))
                    return;
                _LanguageList = value;
                OnPropertyChanged(PropertyNames.LanguageList);
            }
        }

        //--------------------------------------------------------------------
        // SelectedLanguge Property
        //--------------------------------------------------------------------    
        private KeyValuePair<string, string> _SelectedLanguge;
        public KeyValuePair<string, string> SelectedLanguge
        {
            get { return _SelectedLanguge; }
            set
            {
                // Default equality for the pair compares both key and value.
                if (EqualityComparer<KeyValuePair<string, string>>.Default.Equals(_SelectedLanguge, value))
                    return;
                _SelectedLanguge = value;
                // Flag has no setter and is computed from SelectedLanguge, so it must be notified
                // here or a bound flag would keep showing the previous language.
                OnPropertyChanged(PropertyNames.Flag);
                OnPropertyChanged(PropertyNames.SelectedLanguge);
            }
        }

        //--------------------------------------------------------------------
        // Flag Property
        //--------------------------------------------------------------------    
        public DrawingBrush Flag
        {
            get
            {
                // Any unknown key, including the null key of a default pair, falls back to the UK
                // flag, the same as en-US.
                switch (SelectedLanguge.Key)
                {
                    case "en-US":
                        return Icons.FlagUK;
                    case "fr-FR":
                        return Icons.FlagFR;
                    case "de-DE":
                        return Icons.FlagDE;
                    case "nl-NL":
                        return Icons.FlagNL;
                    default:
                        return Icons.FlagUK;
                }
            }
        }

        public void Apply()
        {
            // Compares with the stored UserCulture rather than the resources' current culture, so
            // re-picking the already stored culture closes with false.
            if (Settings.Default.UserCulture == SelectedLanguge.Key)
            {
                TryCloseAsync(false);
                return;
            }
            Settings.Default.UserCulture = SelectedLanguge.Key;
            // Save persists the setting; without it the change would last only for the running
            // process.
            Settings.Default.Save();
            TryCloseAsync(true);
        }

        public void Cancel()
        {
            TryCloseAsync(false);
        }
    }
}
