/*
 * Caliburn.Micro screen that edits three card types (master, online and battery) and their
 * auto-detect switches, reading and writing them directly on the DataManager.Instance singleton
 * with no local copy. The name properties replace the stored CardType when the name changes. The
 * toggle properties flip the matching SoltedorBox flag and then notify both the flag and its
 * brush, so the switch colour follows. Brushes are looked up in the application resources on every
 * read.
 */
using DrareRio.Bank;
using System.Windows.Input;
using Caliburn.Micro;
using GarmeBex.Entities;
using System.Net.NetworkInformation;
using Application = System.Windows.Application;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DrareRio.DataElement;


namespace DrareRio.ViewModel
{
    public class SpecialCardViewModel : Screen
    {
        public ICommand WindowLoadedCommand { get; }
        public ICommand WindowUnloadedCommand { get; }
        /// <summary>
        /// Assigning a different name builds a fresh CardType whose initializer sets only
        /// DisplayName, so other values held by the old instance are not carried over.
        /// </summary>
        public string Master_card
        {
            get => DataManager.Instance.MasterCard.DisplayName;
            set 
            { 
                if(DataManager.Instance.MasterCard.DisplayName != value)
                    DataManager.Instance.MasterCard = new CardType { DisplayName = value?? DataManager.Instance.MasterCard.DisplayName }; 
                // Raised even when the name is unchanged; with no argument, Caliburn.Micro uses
                // the caller name, here Master_card.
                NotifyOfPropertyChange(); 
            }
        }
        public string Online_card
        {
            get => DataManager.Instance.OnlineCard.DisplayName;
            set 
            { 
                if (DataManager.Instance.OnlineCard.DisplayName != value) 
                    DataManager.Instance.OnlineCard = new CardType { DisplayName = value?? DataManager.Instance.OnlineCard.DisplayName }; 
                NotifyOfPropertyChange(); 
            }
        }
        public string Battery_card
        {
            get => DataManager.Instance.BatteryCard.DisplayName;
            set 
            { 
                if (DataManager.Instance.BatteryCard.DisplayName != value) 
                    DataManager.Instance.BatteryCard = new CardType { DisplayName = value?? DataManager.Instance.BatteryCard.DisplayName }; 
                NotifyOfPropertyChange(); 
            }
        }
        /// <summary>
        /// The brush is chosen from the current flag on each read; the as cast gives null if the
        /// resource found is not a SolidColorBrush.
        /// </summary>
        public SolidColorBrush ToggleColorMasterCard => DataManager.Instance.SoltedorBox.AutoDetectMasterCard ? Application.Current.Resources["ToggleButtonOn"] as SolidColorBrush : Application.Current.Resources["ToggleButtonOff"] as SolidColorBrush;
        public SolidColorBrush ToggleColorOnlineCard => DataManager.Instance.SoltedorBox.AutoDetectOnlineCard ? Application.Current.Resources["ToggleButtonOn"] as SolidColorBrush : Application.Current.Resources["ToggleButtonOff"] as SolidColorBrush;
        public SolidColorBrush ToggleColorBatteryCard => DataManager.Instance.SoltedorBox.AutoDetectBatteryCard ? Application.Current.Resources["ToggleButtonOn"] as SolidColorBrush : Application.Current.Resources["ToggleButtonOff"] as SolidColorBrush;

        /// <summary>
        /// The setter discards the incoming value and inverts the stored flag, so each assignment
        /// flips it; assigning false twice in a row ends where it started.
        /// </summary>
        public bool AutoDetectMasterCardIsChecked
        {
            get => DataManager.Instance.SoltedorBox.AutoDetectMasterCard;

            set
            {
                DataManager.Instance.SoltedorBox.AutoDetectMasterCard = !DataManager.Instance.SoltedorBox.AutoDetectMasterCard;
                NotifyOfPropertyChange(() => AutoDetectMasterCardIsChecked);
                // ToggleColorMasterCard is computed, so it must be notified by hand after the flag
                // flips, or the switch keeps its old brush.
                NotifyOfPropertyChange(() => ToggleColorMasterCard);
            }
        }

        public bool AutoDetectOnlineCardIsChecked
        {
            get => DataManager.Instance.SoltedorBox.AutoDetectOnlineCard;

            set
            {
                DataManager.Instance.SoltedorBox.AutoDetectOnlineCard = !DataManager.Instance.SoltedorBox.AutoDetectOnlineCard;
                NotifyOfPropertyChange(() => AutoDetectOnlineCardIsChecked);
                NotifyOfPropertyChange(() => ToggleColorOnlineCard);
            }
        }

        public bool AutoDetectBatteryCardIsChecked
        {
            get => DataManager.Instance.SoltedorBox.AutoDetectBatteryCard;

            set
            {
                DataManager.Instance.SoltedorBox.AutoDetectBatteryCard = !DataManager.Instance.SoltedorBox.AutoDetectBatteryCard;
                NotifyOfPropertyChange(() => AutoDetectBatteryCardIsChecked);
                NotifyOfPropertyChange(() => ToggleColorBatteryCard);
            }
        }       

        public bool IsLoading { get; set; }

        public  void OnWindowLoaded()
        {

        }

        public void OnWindowUnloaded()
        {


        }

        public void Submit()
        {

        }
        public void Delete()
        {
        }
    }
}
