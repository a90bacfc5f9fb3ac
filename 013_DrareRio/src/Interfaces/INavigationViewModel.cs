/*
 * Contract for the navigation view model: screens keyed by name, the current selection, and one
 * assignable Action per menu command, such as Logout, Backup or Reboot. INotifyPropertyChanged
 * lets bindings observe SelectedItem and the other members.
 */
using Caliburn.Micro;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace DrareRio.Interfaces
{
    public interface INavigationViewModel : INotifyPropertyChanged
    {
        Dictionary<string, IScreen> ItemList { get; }
        IScreen SelectedItem { get; set; }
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
