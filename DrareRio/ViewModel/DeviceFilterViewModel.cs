/*
 * Holds one device filter choice for the UI: a name, a group name, a checked flag and a
 * FilterStatement typed over DeviceEntity. Each setter ignores values equal to the current one,
 * and otherwise raises PropertyChanged through the Caliburn.Micro Screen base. The class has no
 * logic of its own; its creator fills in the properties.
 */
using System;
using System.ComponentModel;
using Caliburn.Micro;
using DrareRio.Entities;
using ExpressionBuilder.Generics;

namespace DrareRio.ViewModel
{
    public class DeviceFilterViewModel : Screen
    {
        #region properties

        public String Name
        {
            get => _name;
            set
            {
                // Ordinal comparison is case-sensitive, so changing "A" to "a" raises a change,
                // while null to null does not.
                if (String.Equals(_name, value, StringComparison.Ordinal))
                {
                    return;
                }
                _name = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Name)));
            }
        }

        public String GroupName
        {
            get => _groupName;
            set
            {
                if (String.Equals(_groupName, value, StringComparison.Ordinal))
                {
                    return;
                }
                _groupName = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(GroupName)));
            }
        }

        public Boolean IsChecked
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

        public FilterStatement<DeviceEntity> Statements
        {
            get => _statements;
            set
            {
                // Equals here is the static object.Equals, so unless FilterStatement overrides
                // equality, only the same instance counts as unchanged.
                if (Equals(Statements, value))
                {
                    return;
                }

                _statements = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(Statements)));
            }
        }

        #endregion

        #region constructor

        /// <summary>
        /// All fields keep their defaults: null names, unchecked and no statement.
        /// </summary>
        public DeviceFilterViewModel()
        {
        }

        #endregion

        #region private field

        private String _name;
        private String _groupName;
        private Boolean _isChecked;
        private FilterStatement<DeviceEntity> _statements;

        #endregion
    }
}
