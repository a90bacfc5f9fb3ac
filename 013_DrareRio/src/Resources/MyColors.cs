/*
 * Static SolidColorBrush palette. Each brush is created once, when MyColors is first used, either
 * from a hex string parsed by ColorConverter or from explicit alpha, red, green and blue bytes.
 * Nothing here freezes the brushes, so each belongs to the thread that first touches MyColors, and
 * the fields are public and writable.
 */
using System.Windows.Media;

namespace DrareRio.Resources
{
    public class MyColors
    {
        #region Colors

        /// <summary>
        /// ConvertFromString accepts #AARRGGBB, where the leading FF is full opacity. It returns
        /// object, hence the cast to Color; a malformed string would throw during type
        /// initialization.
        /// </summary>
        public static SolidColorBrush Primary = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#FF87085F"));

        public static SolidColorBrush Secondary = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#FFFFF3D2"));

        /// <summary>
        /// Same color as Secondary but a separate brush object, so changing one brush's Color
        /// leaves the other alone.
        /// </summary>
        public static SolidColorBrush Third = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#FFFFF3D2"));

        /// <summary>
        /// Color.FromArgb takes alpha first, so (255, 34, 62, 76) is opaque; it equals Blue_223e4c
        /// below, and H2_DARK likewise equals Blue_2a4553.
        /// </summary>
        public static SolidColorBrush H1_DARK = new SolidColorBrush(Color.FromArgb(255, 34, 62, 76));

        public static SolidColorBrush H2_DARK = new SolidColorBrush(Color.FromArgb(255, 42, 69, 83));

        public static SolidColorBrush NavIcon = new SolidColorBrush(Color.FromArgb(255, 209, 88, 182));

        public static SolidColorBrush DefaultIcon = new SolidColorBrush(Color.FromArgb(255, 255, 255, 255));

        /// <summary>
        /// Alpha 0 makes this white fully transparent.
        /// </summary>
        public static SolidColorBrush SecondaryIcon = new SolidColorBrush(Color.FromArgb(0, 255, 255, 255));

        public static SolidColorBrush H1_LIGHT = new SolidColorBrush(Color.FromArgb(255, 224, 224, 224));

        public static SolidColorBrush H2_LIGHT = new SolidColorBrush(Color.FromArgb(255, 192, 192, 192));

        /// <summary>
        /// SelectedNav, SelectedIcon, Rfnm and Cylinder all use (25, 227, 181), as four independent
        /// brushes.
        /// </summary>
        public static SolidColorBrush SelectedNav = new SolidColorBrush(Color.FromArgb(255, 25, 227, 181));

        public static SolidColorBrush SelectedIcon = new SolidColorBrush(Color.FromArgb(255, 25, 227, 181));

        public static SolidColorBrush Rfnm = new SolidColorBrush(Color.FromArgb(255, 25, 227, 181));

        public static SolidColorBrush Cylinder = new SolidColorBrush(Color.FromArgb(255, 25, 227, 181));

        /// <summary>
        /// White_FFFFFF and White_FFFCFC are both opaque; their names repeat the full ARGB string.
        /// </summary>
        public static SolidColorBrush White_FFFFFF = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#FFFFFFFF"));

        public static SolidColorBrush White_FFFCFC = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#FFFCFCFC"));

        /// <summary>
        /// A six-digit string has no alpha part and is read as fully opaque.
        /// </summary>
        public static SolidColorBrush White_f2f2f2 = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#F2F2F2"));

        public static SolidColorBrush Grey_95989A = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#95989A"));

        public static SolidColorBrush Grey_565656 = new SolidColorBrush(Color.FromArgb(255, 86, 86, 86));

        /// <summary>
        /// The hex suffix spells the ARGB bytes: 149, 152, 154 are 95 98 9A.
        /// </summary>
        public static SolidColorBrush Grey_FF95989A = new SolidColorBrush(Color.FromArgb(255, 149, 152, 154));

        public static SolidColorBrush Grey_FF6D6D6D = new SolidColorBrush(Color.FromArgb(255, 109, 109, 109));

        public static SolidColorBrush Grey_F5F5F5 = new SolidColorBrush(Color.FromArgb(255, 245, 245, 245));

        public static SolidColorBrush Grey_E4E4E4 = new SolidColorBrush(Color.FromArgb(255, 228, 228, 228));

        public static SolidColorBrush Grey_FFE2E2E2 = new SolidColorBrush(Color.FromArgb(255, 226, 226, 226));

        public static SolidColorBrush Grey_ff4c4c4c = new SolidColorBrush(Color.FromArgb(255, 76, 76, 76));

        /// <summary>
        /// Same color as Grey_565656, held in a separate brush.
        /// </summary>
        public static SolidColorBrush Black_FF565656 = new SolidColorBrush(Color.FromArgb(255, 86, 86, 86));

        public static SolidColorBrush Black_FF4E4E4E = new SolidColorBrush(Color.FromArgb(255, 78, 78, 78));

        public static SolidColorBrush Black_343434 = new SolidColorBrush(Color.FromArgb(255, 52, 52, 52));

        public static SolidColorBrush Red_FFB02626 = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#FFB02626"));

        /// <summary>
        /// The suffix gives the channels in hex: 98, 177, 214 are 62 B1 D6.
        /// </summary>
        public static SolidColorBrush Red_62b1d6 = new SolidColorBrush(Color.FromArgb(255, 98, 177, 214));

        public static SolidColorBrush Red_dc7f6f = new SolidColorBrush(Color.FromArgb(255, 220, 127, 111));

        public static SolidColorBrush Red_F93E3E = new SolidColorBrush(Color.FromArgb(255, 249, 62, 62));

        public static SolidColorBrush Green_007E2E = new SolidColorBrush(Color.FromArgb(255, 0, 126, 46));

        public static SolidColorBrush Green_49CC90 = new SolidColorBrush(Color.FromArgb(255, 73, 204, 144));

        public static SolidColorBrush Blue_FF7F8FC7 = new SolidColorBrush(Color.FromArgb(255, 127, 143, 199));

        public static SolidColorBrush Blue_587381 = new SolidColorBrush(Color.FromArgb(255, 88, 115, 129));

        public static SolidColorBrush Blue_647f8d = new SolidColorBrush(Color.FromArgb(255, 100, 127, 141));

        public static SolidColorBrush Blue_2a4553 = new SolidColorBrush(Color.FromArgb(255, 42, 69, 83));

        public static SolidColorBrush Blue_223e4c = new SolidColorBrush(Color.FromArgb(255, 34, 62, 76));

        public static SolidColorBrush Blue_b1d2e3 = new SolidColorBrush(Color.FromArgb(255, 177, 210, 227));

        /// <summary>
        /// Likewise, 219, 103, 103 are DB 67 67.
        /// </summary>
        public static SolidColorBrush Blue_db6767 = new SolidColorBrush(Color.FromArgb(255, 219, 103, 103));

        public static SolidColorBrush Blue_61AFFE = new SolidColorBrush(Color.FromArgb(255, 97, 175, 254));

        public static SolidColorBrush Orange_ff8f40 = new SolidColorBrush(Color.FromArgb(255, 255, 143, 64));

        /// <summary>
        /// An eight-digit string again, so FF is the alpha byte and FF6900 the color.
        /// </summary>
        public static SolidColorBrush Orange_FF6900 = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#FFFF6900"));
        #endregion
    }
}
