/*
 * Describes a navigation view model: named Caliburn.Micro screens with one selected, plus settable
 * parameterless callbacks for each menu command.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

using Caliburn.Micro;
using Action = System.Action;

namespace DrareRio.Interfaces
{
    public interface INavigationViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// The getter-only property stops replacement of the dictionary, but not changes to its
        /// entries.
        /// </summary>
        Dictionary<string, IScreen> ItemList { get; }
        IScreen SelectedItem { get; set; }
        /// <summary>
        /// Thanks to the alias above, Action here is System.Action, not Caliburn.Micro's type of
        /// the same name.
        /// </summary>
        Action Collapse { get; set; }
        Action Extend { get; set; }
        Action Logout { get; set; }
        Action Shutdown { get; set; }
        Action Restore { get; set; }
        Action Backup { get; set; }
        Action SelectDoorFile { get; set; }
        Action Reboot { get; set; }
        Action ConfigureRFNM { get; set; }
        Action Language { get; set; }
        Action SystemInfo { get; set; }
        Action GetLog { get; set; }
        Action ConfigLog { get; set; }
        Action OpenAPILogs { get; set; }
    }
}
