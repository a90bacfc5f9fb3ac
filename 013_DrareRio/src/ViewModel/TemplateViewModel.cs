/*
 * Caliburn.Micro screen with two input modes. One is a raw string; the other is a set of fields in
 * two numbered groups (LKL, TOF, PFX, LOC and AUT, suffixed 1 and 2). RAWString_Check and
 * Objects_Check select the mode, Visibility properties show each section, and Submit is the
 * action.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using GarmeBex.Process;
using System.Windows;

namespace DrareRio.ViewModel
{
    public class TemplateViewModel : Screen
    {
        /// <summary>
        /// NotifyOfPropertyChange with no argument reports the caller name, RAWString_Check, so a
        /// bound check box re-reads it.
        /// </summary>
        public bool RAWString_Check { get => false; set { NotifyOfPropertyChange(); } }

        public bool Objects_Check { get => false; set { NotifyOfPropertyChange(); } }

        public Visibility RAWStringVisibility { get; }

        public Visibility ObjectsVisibility { get; }

        public Visibility SubmitVisibility { get; }

        // RAW STRING
        public string RAWString { get => ""; set { } }

        // Objects
        public string LKL1 { get; set; }

        public string TOF1 { get; set; }

        public string PFX1 { get; set; }

        public string LOC1 { get; set; }

        public string AUT1 { get; set; }

        public string LKL2 { get; set; }

        public string TOF2 { get; set; }

        public string PFX2 { get; set; }

        public string LOC2 { get; set; }

        public string AUT2 { get; set; }

        public bool IsLoading { get; set; }

        public void Submit()
        {

        }
    }
}
