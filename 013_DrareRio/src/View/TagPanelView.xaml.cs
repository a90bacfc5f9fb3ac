using DrareRio.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Логика взаимодействия для TagPanelView.xaml
    /// </summary>
    public partial class TagPanelView : Window
    {

    }
}
