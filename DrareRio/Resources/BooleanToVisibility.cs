/*
 * Converts a bool binding value to a Visibility in one direction only, because ConvertBack throws.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace DrareRio.Resources {

	public class BooleanToVisibility : IValueConverter {

		public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
			// With no parameter, false collapses the element, and the string "Revert" inverts that
			// mapping. Any other string hides the element when false, which keeps its layout
			// space.
			if (parameter == null)
				return (bool)value ? Visibility.Visible : Visibility.Collapsed;
			else if ((string)parameter == "Revert")
				return (bool)value ? Visibility.Collapsed : Visibility.Visible;
			else
				return (bool)value ? Visibility.Visible : Visibility.Hidden;
		}

		public object ConvertBack(object value, Type targetTypes, object parameter, System.Globalization.CultureInfo culture) {
			throw new NotSupportedException();
		}
	}
}
