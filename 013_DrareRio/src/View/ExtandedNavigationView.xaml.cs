using DrareRio.Entities;
using DrareRio.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Логика взаимодействия для ExtandedNavigationView.xaml
    /// </summary>
    public partial class ExtandedNavigationView : UserControl
    {
        
    }
}
