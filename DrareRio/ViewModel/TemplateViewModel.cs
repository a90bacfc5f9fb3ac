/*
 * Backs a form that sends a template configuration to a device helper in one of two shapes. The
 * first shape is a raw text string, and the second is two structured detail records whose five
 * fields bind to LKL1–AUT1 and LKL2–AUT2. Two check boxes reveal the matching input area, and the
 * submit control stays visible while either box is checked. Submit sets IsLoading and hands the
 * request to GarmeBexHelper with TemplateRequesteResult as the callback, which clears IsLoading
 * and shows the outcome.
 */
using System;
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Properties;
using Prism.Commands;
using System.Windows;
using Screen = Caliburn.Micro.Screen;

namespace DrareRio.ViewModel
{
    public class TemplateViewModel : Screen
    {
        /// <summary>
        /// Both records are created in the constructor and never replaced. The numbered properties
        /// read and write their fields directly, so Submit sends whatever was last entered in them.
        /// </summary>
        private TemplateDetails _templateDetail1;
        private TemplateDetails _templateDetail2;
        public TemplateViewModel()
        {
            _templateDetail1 = new TemplateDetails();
            _templateDetail2 = new TemplateDetails();
            IsLoading = false;
        }

        private bool _rawString_Check;
        public bool RAWString_Check
        {
            get { return _rawString_Check; }
            set
            {
                if (_rawString_Check == value)
                    return;
                _rawString_Check = value;
                // SubmitVisibility depends on both check boxes, so each setter notifies it along
                // with its own visibility.
                OnPropertyChanged(nameof(RAWStringVisibility));
                OnPropertyChanged(nameof(SubmitVisibility));
                OnPropertyChanged(nameof(RAWString_Check));
            }
        }

        private bool _objects_Check;
        public bool Objects_Check
        {
            get { return _objects_Check; }
            set
            {
                if (_objects_Check == value)
                    return;
                _objects_Check = value;
                // Same pattern as the raw setter: notify the dependent visibilities, then the flag
                // itself.
                OnPropertyChanged(nameof(ObjectsVisibility));
                OnPropertyChanged(nameof(SubmitVisibility));
                OnPropertyChanged(nameof(Objects_Check));
            }
        }

        public Visibility RAWStringVisibility
        {
            get
            {
                return RAWString_Check ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        public Visibility ObjectsVisibility
        {
            get
            {
                return Objects_Check ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        public Visibility SubmitVisibility
        {
            get
            {
                // Collapsed only when both boxes are clear, which leaves no way to call Submit
                // from the form without a mode chosen.
                return (Objects_Check || RAWString_Check) ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        private string _rawString;
        public string RAWString
        {
            get { return _rawString; }
            set
            {
                if (string.Equals(_rawString, value))
                    return;
                _rawString = value;
                OnPropertyChanged(nameof(RAWString));
            }
        }

        public string LKL1
        {
            get { return _templateDetail1.LKL; }
            set
            {
                // Compares against the current record field through the getter, so assigning an
                // unchanged value raises no notification. The other nine record properties follow
                // the same pattern.
                if (string.Equals(LKL1, value))
                    return;
                _templateDetail1.LKL = value;
                OnPropertyChanged();
            }
        }

        public string TOF1
        {
            get { return _templateDetail1.TOF; }
            set
            {
                if (string.Equals(TOF1, value))
                    return;
                _templateDetail1.TOF = value;
                OnPropertyChanged();
            }
        }

        public string PFX1
        {
            get { return _templateDetail1.PFX; }
            set
            {
                if (string.Equals(PFX1, value))
                    return;
                _templateDetail1.PFX = value;
                OnPropertyChanged();
            }
        }

        public string LOC1
        {
            get { return _templateDetail1.LOC; }
            set
            {
                if (string.Equals(LOC1, value))
                    return;
                _templateDetail1.LOC = value;
                OnPropertyChanged();
            }
        }

        public string AUT1
        {
            get { return _templateDetail1.AUT; }
            set
            {
                if (string.Equals(AUT1, value))
                    return;
                _templateDetail1.AUT = value;
                OnPropertyChanged();
            }
        }

        public string LKL2
        {
            get { return _templateDetail2.LKL; }
            set
            {
                if (string.Equals(LKL2, value))
                    return;
                _templateDetail2.LKL = value;
                OnPropertyChanged();
            }
        }

        public string TOF2
        {
            get { return _templateDetail2.TOF; }
            set
            {
                if (string.Equals(TOF2, value))
                    return;
                _templateDetail2.TOF = value;
                OnPropertyChanged();
            }
        }

        public string PFX2
        {
            get { return _templateDetail2.PFX; }
            set
            {
                if (string.Equals(PFX2, value))
                    return;
                _templateDetail2.PFX = value;
                OnPropertyChanged();
            }
        }

        public string LOC2
        {
            get { return _templateDetail2.LOC; }
            set
            {
                if (string.Equals(LOC2, value))
                    return;
                _templateDetail2.LOC = value;
                OnPropertyChanged();
            }
        }

        public string AUT2
        {
            get { return _templateDetail2.AUT; }
            set
            {
                if (string.Equals(AUT2, value))
                    return;
                _templateDetail2.AUT = value;
                OnPropertyChanged();
            }
        }

        private bool _isLoading;
        public bool IsLoading
        {
            get { return _isLoading; }
            set
            {
                if (_isLoading == value)
                    return;
                _isLoading = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// When both boxes are checked, the raw string takes precedence, and the structured records
        /// are sent only while RAW is unchecked. IsLoading stays true until the helper invokes the
        /// callback.
        /// </summary>
        public void Submit()
        {
            IsLoading = true;
            if (RAWString_Check)
            {
                GarmeBexHelper.SetTemplateRAW(new TemplateRAW { Templates = RAWString }, TemplateRequesteResult);
            }
            else
            {
                // The request is built from the current contents of the two detail records that
                // the numbered properties edit.
                GarmeBexHelper.SetTemplate(new Template { Template1 = _templateDetail1, Template2 = _templateDetail2 }, TemplateRequesteResult);
            }

        }

        /// <summary>
        /// Serves as the completion callback for both submit paths. It resets IsLoading before
        /// showing a message, so the busy state ends whatever the outcome.
        /// </summary>
        private void TemplateRequesteResult(Result result)
        {
            IsLoading = false;
            if (result.Success)
            {
                MessageBox.Show(Properties.Resources.Success);
            }
            else
            {
                // The error reason reported by the helper is inserted into the localized error
                // text.
                MessageBox.Show(string.Format(Properties.Resources.ErrorWithMessage, result.ErrorReason));
            }
        }
    }
}
