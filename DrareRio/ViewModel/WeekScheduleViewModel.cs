/*
 * Backs a week-schedule screen with a list mode and an edit mode, switched by ListVisibility.
 * Whenever ScheduleModel raises OnUpdateList, the list is rebuilt on the UI thread by wrapping
 * each entry of WeekSchedulelist in a WeekViewModel. The constructor starts a worker thread that
 * asks the model to refresh, and WindowLoadedCommand does the same. ModifyWeekSchedule copies a
 * schedule into the form, and Submit maps the form back into a new WeekSchedule for
 * GarmeBexHelper. Delete and set results trigger another model refresh. Activation is held as a
 * localized display string and converted to and from fixed codes in both directions.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Windows;
using System.Windows.Data;
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Model;
using DrareRio.Properties;
using Prism.Commands;
using System.Windows.Input;


namespace DrareRio.ViewModel
{
    public class WeekScheduleViewModel : Screen
    {
        /// <summary>
        /// BuildWeekScheduleList refills this same instance, so the default view bound to it stays
        /// valid.
        /// </summary>
        private List<WeekViewModel> _weekScheduleList;
        private ICommand _windowLoadedCommand;
        /// <summary>
        /// Holds the Id of the schedule being edited; Submit sends it back as the schedule's Id.
        /// </summary>
        private int weekIndex;
        /// <summary>
        /// Display strings for the activation choices, in the order AlwaysOff, PerDay, AlwaysOn,
        /// ForceAlwaysOn.
        /// </summary>
        private List<string> _activationMode;
        private string selectedActivation;
        private Visibility _listVisibility;
        /// <summary>
        /// Per-day and holiday values copied from, and back into, the WeekSchedule fields of the
        /// same names. This class does not interpret them.
        /// </summary>
        private int monday;
        private int tuesday;
        private int wednesday;
        private int thursday;
        private int friday;
        private int saturday;
        private int sunday;
        private int holiday1;
        private int holiday2;
        private int holiday3;

        /// <summary>
        /// Subscribes before starting the worker thread, so the model's update reaches
        /// BuildWeekScheduleList. That handler moves its work onto the UI thread because the
        /// refresh begins off it.
        /// </summary>
        public WeekScheduleViewModel()
        {
            _weekScheduleList = new List<WeekViewModel>();
            ScheduleModel.Instance.OnUpdateList += BuildWeekScheduleList;

            Thread objthread = new Thread(OnWindowLoaded);
            objthread.Start();
         
            WindowLoadedCommand = new DelegateCommand(OnWindowLoaded);
            ActivationMode = new List<string>();
            ActivationMode.Add(global::DrareRio.Properties.Resources.AlwaysOff);
            ActivationMode.Add(global::DrareRio.Properties.Resources.PerDay);
            ActivationMode.Add(global::DrareRio.Properties.Resources.AlwaysOn);
            ActivationMode.Add(global::DrareRio.Properties.Resources.ForceAlwaysOn);
            ListVisibility = Visibility.Visible;
        }

        public ICommand WindowLoadedCommand
        {
            get => this._windowLoadedCommand;
            private set
            {
                if (object.Equals(this._windowLoadedCommand, value))
                    return;
                this._windowLoadedCommand = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowLoadedCommand)));
            }
        }
       
        /// <summary>
        /// Returns the shared default view for the list, or null if there is no list. Refresh on it
        /// re-reads the list after in-place rebuilds.
        /// </summary>
        public ICollectionView WeekScheduleList
        {
            get
            {
                if (this._weekScheduleList == null)
                    return null;
                return CollectionViewSource.GetDefaultView(_weekScheduleList);
            }
        }

        public int WeekIndex
        {
            get => this.weekIndex;
            set
            {
                if (this.weekIndex == value)
                    return;
                this.weekIndex = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(WeekIndex)));
            }
        }

        public List<string> ActivationMode
        {
            get => this._activationMode;
            private set
            {
                if (object.Equals(this.ActivationMode, value))
                    return;
                this._activationMode = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ActivationMode)));
            }
        }

        /// <summary>
        /// Also raises DayVisibility, which depends on this value.
        /// </summary>
        public string SelectedActivation
        {
            get => this.selectedActivation;
            set
            {
                if (string.Equals(this.selectedActivation, value, StringComparison.Ordinal))
                    return;
                this.selectedActivation = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(DayVisibility)));
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectedActivation)));
            }
        }

        /// <summary>
        /// Also raises ModifyWeekVisibility, which is always the opposite of this value.
        /// </summary>
        public Visibility ListVisibility
        {
            get => this._listVisibility;
            set
            {
                if (this._listVisibility == value)
                    return;
                this._listVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ModifyWeekVisibility)));
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ListVisibility)));
            }
        }

        public Visibility ModifyWeekVisibility => this.ListVisibility != Visibility.Visible ? Visibility.Visible : Visibility.Collapsed;

        /// <summary>
        /// The day inputs are shown only while the selection equals the PerDay display string. Any
        /// other value, including null, hides them.
        /// </summary>
        public Visibility DayVisibility => !(this.SelectedActivation == global::DrareRio.Properties.Resources.PerDay) ? Visibility.Collapsed : Visibility.Visible;

        public int Monday
        {
            get => this.monday;
            set
            {
                if (this.monday == value)
                    return;
                this.monday = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Monday)));
            }
        }

        public int Tuesday
        {
            get => this.tuesday;
            set
            {
                if (this.tuesday == value)
                    return;
                this.tuesday = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Tuesday)));
            }
        }

        public int Wednesday
        {
            get => this.wednesday;
            set
            {
                if (this.wednesday == value)
                    return;
                this.wednesday = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Wednesday)));
            }
        }

        public int Thursday
        {
            get => this.thursday;
            set
            {
                if (this.thursday == value)
                    return;
                this.thursday = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Thursday)));
            }
        }

        public int Friday
        {
            get => this.friday;
            set
            {
                if (this.friday == value)
                    return;
                this.friday = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Friday)));
            }
        }

        public int Saturday
        {
            get => this.saturday;
            set
            {
                if (this.saturday == value)
                    return;
                this.saturday = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Saturday)));
            }
        }

        public int Sunday
        {
            get => this.sunday;
            set
            {
                if (this.sunday == value)
                    return;
                this.sunday = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Sunday)));
            }
        }

        public int Holiday1
        {
            get => this.holiday1;
            set
            {
                if (this.holiday1 == value)
                    return;
                this.holiday1 = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Holiday1)));
            }
        }

        public int Holiday2
        {
            get => this.holiday2;
            set
            {
                if (this.holiday2 == value)
                    return;
                this.holiday2 = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Holiday2)));
            }
        }

        public int Holiday3
        {
            get => this.holiday3;
            set
            {
                if (this.holiday3 == value)
                    return;
                this.holiday3 = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Holiday3)));
            }
        }

        /// <summary>
        /// Runs both on the constructor's worker thread and through WindowLoadedCommand.
        /// </summary>
        private void OnWindowLoaded()
        {
            ScheduleModel.Instance.RefreshList();
        }

        /// <summary>
        /// Handler for ScheduleModel.OnUpdateList. The clear-and-refill runs inside
        /// Execute.OnUIThread because the list is bound to the view and the refresh can start on a
        /// worker thread.
        /// </summary>
        private void BuildWeekScheduleList(object obj, EventArgs e)
        {
            Execute.OnUIThread(() =>
            {
                _weekScheduleList.Clear();
                foreach (var week in ScheduleModel.Instance.WeekSchedulelist)
                {
                    _weekScheduleList.Add(new WeekViewModel(week));
                }
                WeekScheduleList.Refresh();
            });
        }

        /// <summary>
        /// The schedule's Id is both shown in the confirmation text and used as the delete key.
        /// Only OK proceeds, and the result goes to RefreshWeekScheduleList.
        /// </summary>
        public void RemoveWeekSchedule(WeekViewModel week_vm)
        {
            int week_index = week_vm.Weekschedule.Id;

            if (MessageBox.Show(string.Format(global::DrareRio.Properties.Resources.QuestionDeleteWeekSchedule, week_index), global::DrareRio.Properties.Resources.DeleteWekkSchedule, MessageBoxButton.OKCancel) != MessageBoxResult.OK)
                return;
            GarmeBexHelper.DelWeekSchedule(week_index, new Action<Result>(RefreshWeekScheduleList));
        }

        public void ModifyWeekSchedule(WeekViewModel week_vm)
        {
            WeekSchedule weekSchedule = week_vm.Weekschedule;
            // Maps the stored activation code to its display string. Any unrecognised code,
            // "always-off" included, shows as AlwaysOff.
            switch (weekSchedule.Activation)
            {
                case "always-on":
                    SelectedActivation = global::DrareRio.Properties.Resources.AlwaysOn;
                    break;
                case "force-always-on":
                    SelectedActivation = global::DrareRio.Properties.Resources.ForceAlwaysOn;
                    break;
                case "per-day":
                    SelectedActivation = global::DrareRio.Properties.Resources.PerDay;
                    break;
                default:
                    SelectedActivation = global::DrareRio.Properties.Resources.AlwaysOff;
                    break;
            }

            // Day and holiday values are copied unchanged. ListVisibility is set last, so the edit
            // form appears only after every field has been filled.
            Monday = weekSchedule.Monday;
            Tuesday = weekSchedule.Tuesday;
            Wednesday = weekSchedule.Wednesday;
            Thursday = weekSchedule.Thursday;
            Friday = weekSchedule.Friday;
            Saturday = weekSchedule.Saturday;
            Sunday = weekSchedule.Sunday;
            Holiday1 = weekSchedule.Holiday1;
            Holiday2 = weekSchedule.Holiday2;
            Holiday3 = weekSchedule.Holiday3;
            WeekIndex = weekSchedule.Id;
            ListVisibility = Visibility.Collapsed;
        }

        public void Submit()
        {
            string activation;

            // Reverses the mapping in ModifyWeekSchedule. A selection matching none of the three
            // strings, null included, is sent as "always-off".
            if (SelectedActivation == global::DrareRio.Properties.Resources.AlwaysOn)
                activation = "always-on";
            else if (SelectedActivation == global::DrareRio.Properties.Resources.ForceAlwaysOn)
                activation = "force-always-on";
            else if (SelectedActivation == global::DrareRio.Properties.Resources.PerDay)
                activation = "per-day";
            else
                activation = "always-off";

            // Sends a freshly built WeekSchedule from the form fields rather than changing the one
            // shown in the list.
            GarmeBexHelper.SetWeekSchedule(new WeekSchedule()
            {
                Id = WeekIndex,
                Activation = activation,
                Monday = Monday,
                Tuesday = Tuesday,
                Wednesday = Wednesday,
                Thursday = Thursday,
                Friday = Friday,
                Saturday = Saturday,
                Sunday = Sunday,
                Holiday1 = Holiday1,
                Holiday2 = Holiday2,
                Holiday3 = Holiday3,
            }, new Action<Result>(RefreshWeekScheduleList));
            // Returns to the list right after sending, without waiting for the result.
            Back();
        }

        public void Back()
        {
            ListVisibility = Visibility.Visible;
        }

        /// <summary>
        /// Result callback for delete and set. On success it asks the model to refresh, and the
        /// list here is rebuilt when the model raises OnUpdateList.
        /// </summary>
        private void RefreshWeekScheduleList(Result result)
        {
            // A failed request leaves the list as it was and shows a message.
            if (!result.Success)
            {
                // The message box goes through Execute.OnUIThread so it is shown on the UI thread
                // whichever thread delivers the result.
                Execute.OnUIThread(() => MessageBox.Show(String.Format(global::DrareRio.Properties.Resources.ErrorWithMessage, result.ErrorReason)));
                return;
            }
            ScheduleModel.Instance.RefreshList();
        }
    }
}
