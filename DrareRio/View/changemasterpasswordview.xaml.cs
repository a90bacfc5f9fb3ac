using System;
using System.Security.Cryptography;
using System.Windows;
using System.Windows.Controls;
using DrareRio.Properties;
using Action = System.Action;
using ComboBox = System.Windows.Controls.ComboBox;
using UserControl = System.Windows.Controls.UserControl;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for ChangeMasterPasswordView.xaml
    /// </summary>
    public partial class ChangeMasterPasswordView : Window
    {
    }
}
