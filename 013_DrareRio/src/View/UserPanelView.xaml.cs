using DrareRio.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Логика взаимодействия для UserPanelView.xaml
    /// </summary>
    public partial class UserPanelView : UserControl
    {

    }
}
