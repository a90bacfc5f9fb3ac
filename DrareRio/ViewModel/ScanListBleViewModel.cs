/*
 * Dialog screen that lists BLE scan results for one device and lets the user couple the device to
 * the chosen entry. The constructor asks GarmeBexHelper for the entries and passes a callback.
 * That callback wraps each entry in an item view model, publishes the list as a collection view
 * and moves its current item to the first entry. Submit asks for confirmation, then sends the
 * couple request, asks the bridge model to update the device and closes the screen.
 */
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;

using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Properties;
using Seal.Logging;
using DrareRio.Model;

namespace DrareRio.ViewModel
{
    public class ScanListBleViewModel : Screen
    {
        DeviceViewModel _device;
        ICollectionView _onlineRfnms;
        ScanListBleItemViewModel _selectedOnlineRfnm;

        public ScanListBleViewModel(DeviceViewModel device)
        {
            _device = device;
            // The window title combines the device's data type and id.
            DisplayName = string.Format("SOLTEDOR'Ploy - {0} {1}", _device.DataType.ToString(), _device.Id);

            OnlineRfnms = null;
            SelectedOnlineRfnm = null;

            // Results arrive through DisplayParentsForCylinder; until that runs, OnlineRfnms stays
            // null and the list is empty.
            GarmeBexHelper.GetParentsForDevice(_device.Id, DisplayParentsForCylinder);
        }

        #region Properties
        public ScanListBleItemViewModel SelectedOnlineRfnm
        {
            get { return _selectedOnlineRfnm; }
            set
            {
                // Assigning the same instance again raises no notification.
                if (Equals(_selectedOnlineRfnm, value))
                    return;

                _selectedOnlineRfnm = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedOnlineRfnm)));
            }
        }
        public ICollectionView OnlineRfnms
        {
            get { return _onlineRfnms; }
            set
            {
                if (Equals(_onlineRfnms, value))
                    return;

                _onlineRfnms = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(OnlineRfnms)));
            }
        }
        #endregion

        #region Methods

        void DisplayParentsForCylinder(IEnumerable<ScanListBLE> scanListBLEs)
        {
            // Each SignalRSSI gets " %" appended, so "72" becomes "72 %". ToList materializes the
            // projection so the view holds fixed item instances rather than re-running the Select.
            OnlineRfnms = CollectionViewSource.GetDefaultView(scanListBLEs.Select(x => new ScanListBleItemViewModel { Id = x.Id, SignalRSSI = x.SignalRSSI + " %", Quality = x.Quality }).ToList());
            // Puts the view's current item on the first entry; on an empty list there is no
            // current item.
            OnlineRfnms.MoveCurrentToFirst();  
        }
    
        public void Submit(object sender, RoutedEventArgs e)
        {
            Logger.Info(string.Format("Device [{0}]: Submit coupled V2 and RfnmV2 order.", _device.Id));

            // With nothing selected, only a message is shown and no request is sent.
            if (SelectedOnlineRfnm != null)
            {
                MessageBoxResult answer = MessageBox.Show(string.Format(Properties.Resources.QuestionCouple, _device.Id), Properties.Resources.DeviceCoupling, MessageBoxButton.OKCancel);

                if (answer == MessageBoxResult.OK)
                {
                    Logger.Info(string.Format("Device [{0}]: couple order.", _device.Id));
                    // Couple first, then ask the bridge model to update the device, then close.
                    // Cancelling the prompt leaves the dialog open with its selection.
                    GarmeBexHelper.CoupleDevice(_device.Id, SelectedOnlineRfnm.Id);
                    SoltedorBridgeModel.Instance.UpdateDevice(_device.Id);
                    TryCloseAsync();
                }
            }

            else
            {
                MessageBox.Show(Properties.Resources.RfnmNotSelected);
            }
        }

        /// <summary>
        /// Closes without coupling and without any confirmation.
        /// </summary>
        public void Close(object sender, RoutedEventArgs e)
        {
            TryCloseAsync();
        }
        #endregion
    }
}
