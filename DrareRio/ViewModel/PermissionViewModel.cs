/*
 * Pairs a name with a boolean flag; raises no change notifications.
 */
using Caliburn.Micro;
using System.Windows;
using ExpressionBuilder;

using SoltedorBoxRecipes;

namespace DrareRio.ViewModel
{
    public class PermissionViewModel
    {
        public string Name { get; set; }

        public bool Value { get; set; }
    }
}
