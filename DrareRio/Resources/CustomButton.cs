/*
 * A Button whose nullable IsLoading property switches it between the template visual states
 * "Loading" and "Nothing". While it is loading, hit testing is turned off so the button takes no
 * clicks.
 */
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.Resources
{
	public class CustomButton : Button
	{
		public static readonly DependencyProperty LoadingStateProperty = DependencyProperty.Register("IsLoading", typeof(bool?), typeof(CustomButton), new PropertyMetadata(false, OnItemsPropertyChanged));

		public bool? IsLoading
		{
			get { return (bool?)GetValue(LoadingStateProperty); }
			set { SetValue(LoadingStateProperty, value); }
		}

		private static void OnItemsPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			CustomButton b = d as CustomButton;

			// Reading .Value requires IsLoading to be non-null at this point. True disables hit
			// testing, and false re-enables it.
			if (b.IsLoading.Value)
			{
				b.IsHitTestVisible = false;
				VisualStateManager.GoToState(b, "Loading", true);
			}
			else
			{
				b.IsHitTestVisible = true;
				VisualStateManager.GoToState(b, "Nothing", true);
			}
		}
	}
}
