/*
 * Caliburn.Micro screen for week schedules. It shows a list of weeks through WeekScheduleList, and
 * a form with one int per weekday and three holiday slots plus an activation mode chosen from
 * ActivationMode. Its actions remove or modify a WeekViewModel, submit, and go back.
 * ListVisibility, ModifyWeekVisibility and DayVisibility switch between the list and the form.
 */
using DrareRio.Bank;
using System.Windows.Input;
using Caliburn.Micro;
using System.Collections.Generic;
using GarmeBex.Entities;
using System.Net.NetworkInformation;
using Application = System.Windows.Application;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;

namespace DrareRio.ViewModel
{
    public class WeekScheduleViewModel : Screen
    {
        public ICommand WindowLoadedCommand { get; }

        public ICollectionView WeekScheduleList { get; }

        public int WeekIndex { get => 0; set { } }

        public List<string> ActivationMode { get; }

        public string SelectedActivation { get => ""; set { } }

        public Visibility ListVisibility { get; set; }

        public Visibility ModifyWeekVisibility { get; }

        public Visibility DayVisibility { get; }

        public int Monday { get => 0; set { } }

        public int Tuesday { get => 0; set { } }

        public int Wednesday { get => 0; set { } }

        public int Thursday { get => 0; set { } }

        public int Friday { get => 0; set { } }

        public int Saturday { get => 0; set { } }

        public int Sunday { get => 0; set { } }

        public int Holiday1 { get => 0; set { } }

        public int Holiday2 { get => 0; set { } }

        public int Holiday3 { get => 0; set { } }

        /// <summary>
        /// Takes the row's WeekViewModel, whose Weekschedule identifies the week to act on.
        /// </summary>
        public void RemoveWeekSchedule(WeekViewModel week_vm) { }

        public void ModifyWeekSchedule(WeekViewModel week_vm) { }

        public void Submit() { }

        public void Back() { }
    }
}
