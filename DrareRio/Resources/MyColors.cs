/*
 * Makes the application's named brush resources available as static fields, so code-behind can use
 * a brush without doing its own resource lookup. Each field is filled by asking the running WPF
 * Application for a resource key and casting the result to SolidColorBrush. The lookups run in
 * declaration order when the type's static fields are initialized. Application.Current and the
 * dictionaries holding these keys must already be loaded by that point.
 */
using System.Windows;
using System.Windows.Media;

namespace DrareRio.Resources
{
    /// <summary>
    /// The class holds no instance state. The public constructor makes an empty object, and every
    /// brush is read through the type itself.
    /// </summary>
    public class MyColors
    {
        public MyColors()
        { }

        /// <summary>
        /// FindResource throws when no dictionary has the key. Because this runs inside static
        /// initialization, that failure surfaces as a TypeInitializationException, and every field
        /// of the class stays unusable for the rest of the process. The as cast gives null instead
        /// of throwing when the key exists but holds something other than a SolidColorBrush.
        /// </summary>
        public static SolidColorBrush Primary = Application.Current.FindResource("Primary") as SolidColorBrush;

        /// <summary>
        /// These fields are not readonly. Assigning one replaces the brush for all later readers,
        /// but elements that already took the old brush keep it.
        /// </summary>
        public static SolidColorBrush Secondary = Application.Current.FindResource("Secondary") as SolidColorBrush;

        public static SolidColorBrush Third = Application.Current.FindResource("Third") as SolidColorBrush;

        public static SolidColorBrush H1_DARK = Application.Current.FindResource("H1_DARK") as SolidColorBrush;

        public static SolidColorBrush H2_DARK = Application.Current.FindResource("H2_DARK") as SolidColorBrush;

        public static SolidColorBrush NavIcon = Application.Current.FindResource("NavIcon") as SolidColorBrush;

        public static SolidColorBrush DefaultIcon = Application.Current.FindResource("DefaultIcon") as SolidColorBrush;

        public static SolidColorBrush SecondaryIcon = Application.Current.FindResource("SecondaryIcon") as SolidColorBrush;

        public static SolidColorBrush H1_LIGHT = Application.Current.FindResource("H1_LIGHT") as SolidColorBrush;

        public static SolidColorBrush H2_LIGHT = Application.Current.FindResource("H2_LIGHT") as SolidColorBrush;

        public static SolidColorBrush SelectedNav = Application.Current.FindResource("SelectedNav") as SolidColorBrush;

        public static SolidColorBrush SelectedIcon = Application.Current.FindResource("SelectedIcon") as SolidColorBrush;

        /// <summary>
        /// The resource key here is Rfnm_Color rather than the field name, so renaming either side
        /// means editing this string. Cylinder below pairs with Cylinder_Color the same way.
        /// </summary>
        public static SolidColorBrush Rfnm = Application.Current.FindResource("Rfnm_Color") as SolidColorBrush;

        public static SolidColorBrush Cylinder = Application.Current.FindResource("Cylinder_Color") as SolidColorBrush;





        // WHITE - BRUSHES
        public static SolidColorBrush White_FFFFFF = Application.Current.FindResource("White_FFFFFF") as SolidColorBrush;
        /// <summary>
        /// The hex-like suffixes are only part of the key strings. The color each brush paints is
        /// whatever its dictionary entry defines, so editing the dictionary changes these brushes
        /// without touching this class.
        /// </summary>
        public static SolidColorBrush White_FFFCFC = Application.Current.FindResource("White_FFFCFC") as SolidColorBrush;
        public static SolidColorBrush White_f2f2f2 = Application.Current.FindResource("White_f2f2f2") as SolidColorBrush;

        // GREY - BRUSHES
        public static SolidColorBrush Grey_95989A = Application.Current.FindResource("Grey_95989A") as SolidColorBrush;
        public static SolidColorBrush Grey_565656 = Application.Current.FindResource("Grey_565656") as SolidColorBrush;
        public static SolidColorBrush Grey_FF95989A = Application.Current.FindResource("Grey_FF95989A") as SolidColorBrush;
        public static SolidColorBrush Grey_FF6D6D6D = Application.Current.FindResource("Grey_FF6D6D6D") as SolidColorBrush;
        public static SolidColorBrush Grey_F5F5F5 = Application.Current.FindResource("Grey_F5F5F5") as SolidColorBrush;
        public static SolidColorBrush Grey_E4E4E4 = Application.Current.FindResource("Grey_E4E4E4") as SolidColorBrush;
        public static SolidColorBrush Grey_FFE2E2E2 = Application.Current.FindResource("Grey_FFE2E2E2") as SolidColorBrush;
        public static SolidColorBrush Grey_ff4c4c4c = Application.Current.FindResource("Grey_ff4c4c4c") as SolidColorBrush;

        // BLACK - BRUSHES
        public static SolidColorBrush Black_FF565656 = Application.Current.FindResource("Black_FF565656") as SolidColorBrush;
        public static SolidColorBrush Black_FF4E4E4E = Application.Current.FindResource("Black_FF4E4E4E") as SolidColorBrush;
        public static SolidColorBrush Black_343434 = Application.Current.FindResource("Black_343434") as SolidColorBrush;

        // RED - BRUSHES
        public static SolidColorBrush Red_FFB02626 = Application.Current.FindResource("Red_FFB02626") as SolidColorBrush;
        public static SolidColorBrush Red_62b1d6 = Application.Current.FindResource("Red_62b1d6") as SolidColorBrush;
        public static SolidColorBrush Red_dc7f6f = Application.Current.FindResource("Red_dc7f6f") as SolidColorBrush;
        public static SolidColorBrush Red_F93E3E = Application.Current.FindResource("Red_F93E3E") as SolidColorBrush;

        // Green - BRUSHES
        public static SolidColorBrush Green_007E2E = Application.Current.FindResource("Green_007E2E") as SolidColorBrush;
        public static SolidColorBrush Green_49CC90 = Application.Current.FindResource("Green_49CC90") as SolidColorBrush;

        // BLUE - BRUSHES
        public static SolidColorBrush Blue_FF7F8FC7 = Application.Current.FindResource("Blue_FF7F8FC7") as SolidColorBrush;
        public static SolidColorBrush Blue_587381 = Application.Current.FindResource("Blue_587381") as SolidColorBrush;
        public static SolidColorBrush Blue_647f8d = Application.Current.FindResource("Blue_647f8d") as SolidColorBrush;
        public static SolidColorBrush Blue_2a4553 = Application.Current.FindResource("Blue_2a4553") as SolidColorBrush;
        public static SolidColorBrush Blue_223e4c = Application.Current.FindResource("Blue_223e4c") as SolidColorBrush;
        public static SolidColorBrush Blue_b1d2e3 = Application.Current.FindResource("Blue_b1d2e3") as SolidColorBrush;
        public static SolidColorBrush Blue_db6767 = Application.Current.FindResource("Blue_db6767") as SolidColorBrush;
        /// <summary>
        /// A key missing from the dictionaries breaks the whole class, not just its own field, so
        /// keys must be added to the resources before fields are added here.
        /// </summary>
        public static SolidColorBrush Blue_61AFFE = Application.Current.FindResource("Blue_61AFFE") as SolidColorBrush;

        // ORANGE - BRUSHES
        public static SolidColorBrush Orange_ff8f40 = Application.Current.FindResource("Orange_ff8f40") as SolidColorBrush;
        /// <summary>
        /// This is the last lookup in declaration order. Once it returns, every field is set,
        /// either to a brush or to null after a failed cast.
        /// </summary>
        public static SolidColorBrush Orange_FF6900 = Application.Current.FindResource("Orange_FF6900") as SolidColorBrush;
    }
}
