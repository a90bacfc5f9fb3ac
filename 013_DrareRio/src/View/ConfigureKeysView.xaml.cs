using DrareRio.Entities;
using DrareRio.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Логика взаимодействия для ConfigureKeysView.xaml
    /// </summary>
    public partial class ConfigureKeysView : UserControl
    {

    }
}
