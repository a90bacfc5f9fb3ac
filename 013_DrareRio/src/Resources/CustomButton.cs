/*
 * Extends Button with a nullable IsLoading flag, stored as a dependency property so that styles,
 * triggers and bindings can react to a loading state.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.Resources
{
    public class CustomButton : Button
    {
        /// <summary>
        /// Registered under the name IsLoading, which must match the CLR wrapper below for XAML to
        /// resolve it; the default is null, and bindings are two-way unless they say otherwise.
        /// </summary>
        public static readonly DependencyProperty LoadingStateProperty = DependencyProperty.Register("IsLoading", typeof(Nullable<bool>), typeof(CustomButton), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public Nullable<bool> IsLoading
        {
            get => (Nullable<bool>)GetValue(LoadingStateProperty);
            set => SetValue(LoadingStateProperty, value);
        }
    }
}
