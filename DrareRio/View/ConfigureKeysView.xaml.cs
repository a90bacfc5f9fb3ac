using System.Windows.Controls;

namespace DrareRio.View;

/// <summary>
///     Interaktionslogik für ConfigureKeysView.xaml
/// </summary>
public partial class ConfigureKeysView : UserControl
{
    /// <summary>
    /// Buttons bind to view-model actions by name through Caliburn.Micro conventions.
    /// </summary>
    public ConfigureKeysView()
    {
        InitializeComponent();
    }
}
