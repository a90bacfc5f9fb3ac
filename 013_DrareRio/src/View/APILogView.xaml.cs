using DrareRio.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Логика взаимодействия для APILogView.xaml
    /// </summary>
    public partial class APILogView : Window
    {

    }
}
