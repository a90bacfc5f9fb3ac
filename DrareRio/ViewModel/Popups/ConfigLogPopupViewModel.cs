/*
 * Lets the user view and change three log levels (network manager, PHP and system) in a popup. The
 * constructor fills three key-to-label tables, sets each selection to the -1 "not chosen" value,
 * and then asks GarmeBexHelper for the current configuration, passing GetLogConfiguration as the
 * callback that swaps those values for matching table entries. Apply packs the three selected keys
 * into a SoltedorBoxLogConfiguration and sends it. GetRequestResult then reports the outcome and
 * closes the popup on success.
 */
using GarmeBex.Entities;
using DrareRio.Properties;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace DrareRio.ViewModel.Popups
{
	using Resources = DrareRio.Properties.Resources;

	public class ConfigLogPopupViewModel : Screen
	{
		public ConfigLogPopupViewModel()
		{
			DisplayName = string.Format("SoltedorPloy - {0}", Resources.LogConfiguration);

			// Keys 0 to 5 are cumulative, so each level adds one severity to the ones below it;
			// key 3 covers Fatal through Info.
			NetManagerLogLevelList = new Dictionary<int, string>();
			NetManagerLogLevelList.Add(0, "0: Fatal");
			NetManagerLogLevelList.Add(1, "1: Fatal, Error");
			NetManagerLogLevelList.Add(2, "2: Fatal, Error, Warning");
			NetManagerLogLevelList.Add(3, "3: Fatal, Error, Warning, Info");
			NetManagerLogLevelList.Add(4, "4: Fatal, Error, Warning, Info, Trace");
			NetManagerLogLevelList.Add(5, "5: Fatal, Error, Warning, Info, Trace, Debug");

			// PHP keys are sparse (1, 100, … 600), so a selection must be found by key, not by
			// position.
			PhpLogLevelList = new Dictionary<int, string>();
			PhpLogLevelList.Add(1, "1: API mod");
			PhpLogLevelList.Add(100, "100: DEBUG mod");
			PhpLogLevelList.Add(200, "200: INFO mod");
			PhpLogLevelList.Add(250, "250: NOTICE mod");
			PhpLogLevelList.Add(300, "300: WARNING mod");
			PhpLogLevelList.Add(400, "400: ERROR mod");
			PhpLogLevelList.Add(500, "500: CRITICAL mod");
			PhpLogLevelList.Add(550, "550: ALERT mod");
			PhpLogLevelList.Add(600, "600: EMERGENCY mod");

			SystemLogLevelList = new Dictionary<int, string>();
			SystemLogLevelList.Add(0, "0: Fatal");
			SystemLogLevelList.Add(1, "1: Fatal, Error");
			SystemLogLevelList.Add(2, "2: Fatal, Error, Warning");
			SystemLogLevelList.Add(3, "3: Fatal, Error, Warning, Info");
			SystemLogLevelList.Add(4, "4: Fatal, Error, Warning, Info, Trace");
			SystemLogLevelList.Add(5, "5: Fatal, Error, Warning, Info, Trace, Debug");

			// A -1 key with a null label means "not chosen"; Apply will not send anything while
			// any of the three still holds it.
			NetManagerLogLevel = new KeyValuePair<int, string>(-1, null);
			PhpLogLevel = new KeyValuePair<int, string>(-1, null);
			SystemLogLevel = new KeyValuePair<int, string>(-1, null);

			// This runs last so the three tables already exist when the callback looks up the
			// received levels.
			GarmeBexHelper.GetLogConfiguration(GetLogConfiguration);
		}

		public Dictionary<int, string> NetManagerLogLevelList { get; }
		public Dictionary<int, string> PhpLogLevelList { get; }
		public Dictionary<int, string> SystemLogLevelList { get; }

		private KeyValuePair<int, string> _netManagerLogLevel;
		public KeyValuePair<int, string> NetManagerLogLevel
		{
			get
			{
				return _netManagerLogLevel;
			}
			set
			{
				// The default comparer checks both key and label, so assigning the same pair again
				// raises no change notification.
				if (EqualityComparer<KeyValuePair<int, string>>.Default.Equals(NetManagerLogLevel, value))
				{
					return;
				}

				_netManagerLogLevel = value;
				OnPropertyChanged(new PropertyChangedEventArgs(nameof(NetManagerLogLevel)));
			}
		}

		private KeyValuePair<int, string> _phpLogLevel;
		public KeyValuePair<int, string> PhpLogLevel
		{
			get
			{
				return _phpLogLevel;
			}
			set
			{
				if (EqualityComparer<KeyValuePair<int, string>>.Default.Equals(PhpLogLevel, value))
				{
					return;
				}

				_phpLogLevel = value;
				OnPropertyChanged(new PropertyChangedEventArgs(nameof(PhpLogLevel)));
			}
		}

		private KeyValuePair<int, string> _systemLogLevel;
		public KeyValuePair<int, string> SystemLogLevel
		{
			get
			{
				return _systemLogLevel;
			}
			set
			{
				if (EqualityComparer<KeyValuePair<int, string>>.Default.Equals(SystemLogLevel, value))
				{
					return;
				}

				_systemLogLevel = value;
				OnPropertyChanged(new PropertyChangedEventArgs(nameof(SystemLogLevel)));
			}
		}

		/// <summary>
		/// A null config leaves every selection unchanged, and so does a level of -1 for that one
		/// selection. Single throws when a received level is not a key of its table, for example a
		/// PHP level of 150.
		/// </summary>
		public void GetLogConfiguration(SoltedorBoxLogConfiguration config)
		{
			if (config != null)
			{
				if (config.LogLevel != -1)
				{
					NetManagerLogLevel = NetManagerLogLevelList.Single(x => x.Key == config.LogLevel);
				}

				if (config.PhpLogLevel != -1)
				{
					PhpLogLevel = PhpLogLevelList.Single(x => x.Key == config.PhpLogLevel);
				}

				if (config.SystemLogLevel != -1)
				{
					SystemLogLevel = SystemLogLevelList.Single(x => x.Key == config.SystemLogLevel);
				}
			}
		}

		public void Apply()
		{
			// If any level is still -1, the user gets a message and no request is made.
			if (NetManagerLogLevel.Key == -1 || PhpLogLevel.Key == -1 || SystemLogLevel.Key == -1)
			{
				MessageBox.Show(Resources.LogLevelMissing);
				return;
			}

			var configuration = new SoltedorBoxLogConfiguration();
			configuration.LogLevel = NetManagerLogLevel.Key;
			configuration.PhpLogLevel = PhpLogLevel.Key;
			configuration.SystemLogLevel = SystemLogLevel.Key;
			GarmeBexHelper.SetLogConfiguration(configuration, GetRequestResult);
		}

		/// <summary>
		/// On success, the service reboot is requested before the popup closes with true. A failed
		/// result shows its reason after the error text, and a null result shows only a generic
		/// error; in both cases the popup stays open.
		/// </summary>
		private void GetRequestResult(Result result)
		{
			if (result != null)
			{
				if (result.Success)
				{
					MessageBox.Show(Resources.Success);
					GarmeBexHelper.ServiceReboot();
					TryCloseAsync(true);
				}
				else
				{
					MessageBox.Show(Resources.ErrorWithMessage + result.ErrorReason);
				}
			}
			else
			{
				MessageBox.Show(Resources.Error);
			}
		}

		/// <summary>
		/// Closes with false, so nothing chosen here is sent.
		/// </summary>
		public void Cancel()
		{
			TryCloseAsync(false);
		}
	}
}
