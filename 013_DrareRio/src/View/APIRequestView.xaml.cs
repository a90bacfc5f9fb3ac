using DrareRio.Entities;
using DrareRio.View.Behaviors;
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Логика взаимодействия для APIRequestView.xaml
    /// </summary>
    public partial class APIRequestView : UserControl
    {

    }
}
