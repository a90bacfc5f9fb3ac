/*
 * A binding converter that turns a view id string into its icon through
 * Converters.ConvertIdToIcon. Unknown ids give null, and ConvertBack throws.
 */
using System;
using System.Windows.Data;

namespace DrareRio.Resources {
	public class IconNameToDrawingBrush : IValueConverter {
		public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
			return Converters.ConvertIdToIcon((string)value);
		}

		public object ConvertBack(object value, Type targetTypes, object parameter, System.Globalization.CultureInfo culture) {
			throw new NotSupportedException();
		}
	}
}
