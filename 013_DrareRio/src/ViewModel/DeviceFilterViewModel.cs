/*
 * Carries one filter choice: display name, group, checked flag and a FilterStatement over
 * DeviceEntity, with no logic of its own.
 */
using DrareRio.Entities;
using ExpressionBuilder.Generics;
using Caliburn.Micro;

namespace DrareRio.ViewModel
{
    public class DeviceFilterViewModel : Screen
    {
        public string Name { get; set; }
        public string GroupName { get; set; }
        public bool IsChecked { get; set; }
        public FilterStatement<DeviceEntity> Statements { get; set; }
    }
}
