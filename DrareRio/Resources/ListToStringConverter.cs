/*
 * Two binding converters that turn lists into comma-joined strings and parse edited text back into
 * lists. Plain strings are joined directly. Alarm events are written with their own ToString and
 * parsed back from "code=time" pairs. Parse errors are reported in a message box instead of being
 * thrown to the binding.
 */
using GarmeBex.Entities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;

namespace DrareRio.Resources
{
    [ValueConversion(sourceType:typeof(List<string>), targetType:typeof(string))]
    public class ListToStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Only a string target is accepted, so a binding to any other property type throws
            // here.
            if (targetType != typeof(string))
            {
                throw new InvalidOperationException("The target must be a String");
            }

            // Items are joined with a bare comma and no space. For example, ["a", "b"] gives
            // "a,b".
            return String.Join(",", ((List<string>)value).ToArray());
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (targetType != typeof(List<string>))
            {
                throw new InvalidOperationException("The target must be a List<string>");
            }

            List<string> parsedList = new List<string>();
            try
            {
                // Spaces are kept, so "a, b" gives "a" and " b". Empty text gives a single empty
                // entry. Null or non-string input throws inside the try, and the empty list is
                // returned after the message.
                parsedList = ((string)value).Split(',').ToList();
            }
            catch
            {
                System.Windows.MessageBox.Show("Incorrect format (ex: 53.01020304, 53.A1A2A3A4)");
            }
           

            return parsedList;
        }
    }

    [ValueConversion(sourceType: typeof(List<AlarmEvent>), targetType: typeof(string))]
    public class ListAlarmEventToStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (targetType != typeof(string))
            {
                throw new InvalidOperationException("The target must be a String");
            }

            List<string> listAlarmEvent = new List<string>();

            // The output format depends on AlarmEvent.ToString. ConvertBack expects each item as
            // "code=time".
            foreach (var alarmEvent in (List<AlarmEvent>)value)
            {
                listAlarmEvent.Add(alarmEvent.ToString());
            }

            return String.Join(",", listAlarmEvent.ToArray());
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (targetType != typeof(List<AlarmEvent>))
            {
                throw new InvalidOperationException("The target must be a List<string>");
            }

            List<AlarmEvent> parsedList = new List<AlarmEvent>();
            try
            {
                var alarmEvents = ((string)value).Split(',');

                foreach (var alarmEvent in alarmEvents)
                {
                    var cutAlarmEvent = alarmEvent.Split('=');
                    // An item without '=' or with a non-integer time throws, and that ends the
                    // loop. Pairs parsed before the failure stay in the returned list. For
                    // example, "A=50,B" returns one event (A, 50) and then shows the message.
                    parsedList.Add(new AlarmEvent {EventCode = cutAlarmEvent[0], AlarmTime = Int32.Parse(cutAlarmEvent[1])});
                }
                
            }
            catch
            {
                System.Windows.MessageBox.Show("Incorrect format (ex: SoltedorDeviceOpened=50,SoltedorDeviceClosed=0)");
            }


            return parsedList;
        }
    }
}
