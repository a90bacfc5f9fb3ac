using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Логика взаимодействия для SpecialCardView.xaml
    /// </summary>
    public partial class SpecialCardView : UserControl
    {

    }
}
