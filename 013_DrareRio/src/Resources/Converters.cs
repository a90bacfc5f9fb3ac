/*
 * WPF IValueConverter classes used by XAML bindings. Two declare a list-to-string conversion, one
 * maps icon ids to DrawingBrush icons through the static Converters helpers, and one maps a bool
 * to Visibility. None of them has fields, so one instance can serve many bindings.
 */
using GarmeBex.Entities;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace DrareRio.Resources
{
    /// <summary>
    /// The ValueConversion attribute only declares the source and target types to designers and
    /// tools; it does not check what a binding actually passes in.
    /// </summary>
    [ValueConversion(typeof(List<string>), typeof(string))]
    public class ListToStringConverter : IValueConverter
    {
        #region Convert
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return "";
        }
        #endregion

        #region ConvertBack
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
        #endregion
    }

    [ValueConversion(typeof(List<AlarmEvent>), typeof(string))]
    public class ListAlarmEventToStringConverter : IValueConverter
    {
        #region Convert
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return "";
        }
        #endregion

        #region ConvertBack
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
        #endregion
    }

    /// <summary>
    /// Delegates both directions to the static Converters helpers, so whatever they return reaches
    /// the bound property unchanged.
    /// </summary>
    public class IconNameToDrawingBrush : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The direct cast throws InvalidCastException when the bound value is not a string; a
            // null value passes through the cast.
            return Resources.Converters.ConvertIdToIcon((string)value);
        }

        public object ConvertBack(object value, Type targetTypes, object parameter, CultureInfo culture)
        {
            // The cast throws InvalidCastException when the value is not a DrawingBrush.
            return Resources.Converters.ConvertIconToId((DrawingBrush)value);
        }
    }

    /// <summary>
    /// Maps true to Visible and false to Collapsed, so a hidden element takes no layout space;
    /// Hidden would keep its space.
    /// </summary>
    public class BooleanToVisibility : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Unboxing throws NullReferenceException for a null value and InvalidCastException for
            // a value that is not a bool.
            return (bool)value ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetTypes, object parameter, CultureInfo culture)
        {
            // Only Visible maps back to true; both Collapsed and Hidden give false.
            return (System.Windows.Visibility)value == System.Windows.Visibility.Visible;
        }
    }
}
