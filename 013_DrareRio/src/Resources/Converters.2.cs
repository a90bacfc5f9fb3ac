/*
 * Static helpers for mapping a string icon id to a DrawingBrush and back, and for mapping a
 * sequence of ids to a list of brushes; IconNameToDrawingBrush calls the first two, and as written
 * each returns null.
 */
using GarmeBex.Entities;
using DrareRio.FakeData;
using System.Collections.Generic;
using System.Windows;
using GarmeBex.Tools;
using System.Windows.Media;

namespace DrareRio.Resources
{
    public class Converters
    {
        public static string ConvertIconToId(DrawingBrush ic) 
        {
            return null;
        }
        public static DrawingBrush ConvertIdToIcon(string id)
        {
            return null;
        }
        public static List<DrawingBrush> ConvertIdListToIconList(IEnumerable<string> idList)
        {
            return null;
        }
    }
}
