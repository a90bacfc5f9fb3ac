/*
 * A named, checkable entry that raises change notifications. Name can only be set from inside the
 * class, and IsChecked starts false.
 */
using System;
using System.ComponentModel;
using Caliburn.Micro;

namespace DrareRio.ViewModel
{
    public class Item : Screen
    {
        #region properties and attributes
        public string Name 
        { 
            get => _name;
            private set
            {
                if (string.Equals(_name, value, StringComparison.Ordinal))
                {
                    return;
                }
                _name = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Name)));
            }
        }

        public bool IsChecked
        { 
            get => _isChecked;
            set
            {
                if (_isChecked == value)
                {
                    return;
                }
                _isChecked = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsChecked)));
            }
        }
        #endregion

        #region constructor

        public Item(string name)
        {
            // Going through the property raises PropertyChanged for Name. IsChecked is already
            // false, so its setter returns early.
            Name = name;
            IsChecked = false;
        }
        #endregion

        #region MyRegion

        public override string ToString()
        {
            // Returns fixed prompt text instead of Name, so any control that displays an item
            // through ToString shows this placeholder.
            return "Select devices...";
        }
        #endregion

        #region attributes

        private string _name;
        private bool _isChecked;

        #endregion
    }
}
