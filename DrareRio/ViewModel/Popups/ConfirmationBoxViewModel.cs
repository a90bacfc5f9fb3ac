/*
 * Holds the texts shown by a confirmation popup and closes the popup with true when the user
 * confirms. Each of the five string properties raises a change notification only when its new
 * value differs from the old one under ordinal comparison.
 */
namespace DrareRio.ViewModel.Popups
{
	public class ConfirmationBoxViewModel : Screen
	{
		public ConfirmationBoxViewModel()
		{

		}

		private string _mainTitle;
		public string MainTitle
		{
			get
			{
				return _mainTitle;
			}
			set
			{
				// Ordinal comparison counts strings that differ only in letter case as different,
				// so such a change still notifies. Two nulls count as equal, so setting null again
				// is ignored.
				if (string.Equals(_mainTitle, value, System.StringComparison.Ordinal))
				{
					return;
				}

				_mainTitle = value;
				OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs(nameof(MainTitle)));
			}
		}

		private string _mainText;
		public string MainText
		{
			get
			{
				return _mainText;
			}
			set
			{
				if (string.Equals(_mainText, value, System.StringComparison.Ordinal))
				{
					return;
				}

				_mainText = value;
				OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs(nameof(MainText)));
			}
		}

		private string _confirmationText;
		public string ConfirmationText
		{
			get
			{
				return _confirmationText;
			}
			set
			{
				if (string.Equals(_confirmationText, value, System.StringComparison.Ordinal))
				{
					return;
				}

				_confirmationText = value;
				OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs(nameof(ConfirmationText)));
			}
		}

		private string _subTitle;
		public string SubTitle
		{
			get
			{
				return _subTitle;
			}
			set
			{
				if (string.Equals(_subTitle, value, System.StringComparison.Ordinal))
				{
					return;
				}

				_subTitle = value;
				OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs(nameof(SubTitle)));
			}
		}

		private string _confirmationMsg;
		public string ConfirmationMsg
		{
			get
			{
				return _confirmationMsg;
			}
			set
			{
				if (string.Equals(_confirmationMsg, value, System.StringComparison.Ordinal))
				{
					return;
				}

				_confirmationMsg = value;
				OnPropertyChanged(new System.ComponentModel.PropertyChangedEventArgs(nameof(ConfirmationMsg)));
			}
		}

		/// <summary>
		/// Closing with true is the only result this class produces itself.
		/// </summary>
		public void Confirm()
		{
			TryCloseAsync(true);
		}
	}
}
