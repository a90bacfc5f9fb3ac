/*
 * Holds the display data of one ScanListBle entry: an identifier, the signal RSSI and quality as
 * strings, and a read-only tooltip and icon brush for the quality. It has no behaviour of its own.
 */
using GarmeBex.Entities;
using DrareRio.Interfaces;
using System.Windows;

using Caliburn.Micro;
using DrareRio.Services;
using System.Windows.Resources;
using System.Windows.Media;
using System.Net.Mail;

namespace DrareRio.ViewModel
{
    public class ScanListBleItemViewModel
    {
        #region Fields
        public string Id { get; set; }
        public string SignalRSSI { get; set; }
        public string Quality { get; set; }
        public string QualityTooltip { get; }
        public DrawingBrush QualityIcon { get; }
        #endregion

        #region Constructors
        #endregion

        #region Event Handlers
        #endregion

        #region Methods
        #endregion
    }
}
