using System.Windows;
using System.Windows.Controls;
using DrareRio.ViewModel;
using System.Windows.Media.Animation;
using DrareRio.View.Behaviors;

namespace DrareRio.View
{
    /// <summary>
    /// Логика взаимодействия для MainView.xaml
    /// </summary>
    public partial class MainView : Window
    {
    }
}
