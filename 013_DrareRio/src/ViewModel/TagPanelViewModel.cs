/*
 * Caliburn.Micro screen for a tag permission form: tag id, role chosen from RoleList, week id,
 * start and end time parts and dates, with Add, Modify and Cancel actions and with SetTag
 * producing a Result. ModifyVisibility and AddVisibility let one panel serve both adding and
 * editing, under a read-only Title.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using GarmeBex.Tools;
using System.Windows.Media;

namespace DrareRio.ViewModel
{
    public class TagPanelViewModel : Screen
    {
        public bool AutoDetectIsChecked
        {
            get => false;

            set { }
        }

        public List<string> RoleList { get; }

        /// <summary>
        /// The as cast yields null if the ToggleButtonOn resource is not a SolidColorBrush.
        /// </summary>
        public SolidColorBrush ToggleColor => Application.Current.Resources["ToggleButtonOn"] as SolidColorBrush;

        public Visibility ModifyVisibility { get; }

        public Visibility AddVisibility { get; }

        public string Title { get; }

        public int SlotId { get; set; }

        public string SelectedRole { get; set; }

        /// <summary>
        /// Starts at 255 rather than 0; the initializer runs before any constructor body, so a
        /// binding reads 255 until something assigns it.
        /// </summary>
        public int WeekId { get; set; } = 255;

        public string TagId { get => null; set { } }

        public int HourFrom  { get => 0; set { } }

        public int MinuteFrom { get => 0; set { } }

        public int SecondFrom { get => 0; set { } }
        public DateTime DateFrom { get => new DateTime(); set { } }

        public int HourTo { get => 0; set { } }

        public int MinuteTo { get => 0; set { } }

        public int SecondTo { get => 0; set { } }

        public DateTime DateTo { get => new DateTime(); set { } }

        public ICommand WindowUnloadedCommand { get; }


        public void Cancel() { }

        public void Add() { }

        public void Modify() { }

        public Result SetTag() => new Result { };
    }
}
