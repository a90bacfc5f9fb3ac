/*
 * Caliburn.Micro popup screen for choosing three log levels, for NetManager, Php and System logs.
 * Each set of levels is offered as an int-to-label dictionary and chosen as one key/value pair,
 * with GetLogConfiguration taking a SoltedorBoxLogConfiguration and with Apply and Cancel actions.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Resources;
using System.Collections.Generic;
using System.Windows;

namespace DrareRio.ViewModel.Popups
{
    public class ConfigLogPopupViewModel : Screen
    {
        public Dictionary<int, string> NetManagerLogLevelList { get; }

        public Dictionary<int, string> PhpLogLevelList { get; }

        public Dictionary<int, string> SystemLogLevelList { get; }

        /// <summary>
        /// The selection is a whole KeyValuePair, so a list bound to the dictionary can show the
        /// label while the key carries the numeric level.
        /// </summary>
        public KeyValuePair<int, string> NetManagerLogLevel
        {
            get => default;
            set { }
        }

        public KeyValuePair<int, string> PhpLogLevel
        {
            get => default;
            set { }
        }

        public KeyValuePair<int, string> SystemLogLevel
        {
            get => default;
            set { }
        }

        public void GetLogConfiguration(SoltedorBoxLogConfiguration config)
        {

        }

        public void Apply()
        {
        }

        public void Cancel()
        {
        }
    }
}
