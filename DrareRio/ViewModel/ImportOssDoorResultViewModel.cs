/*
 * Shows the outcome of an OSS door import in a closable screen. The constructor stores the import
 * message, sets a fixed window title and builds the main text by appending the file name to a
 * resource prefix. Save closes the screen with true, while Finish asks a yes/no question first and
 * closes with false only on Yes, leaving the screen open on No.
 */
using Caliburn.Micro;
using System;
using System.ComponentModel;
using System.Windows;
using PropertyNames = DrareRio.Properties.ViewModelPropertyNames.ImportOssDoorResultViewModel;

namespace DrareRio.ViewModel
{
    public class ImportOssDoorResultViewModel : Screen
    {
        private string _resultImportMsg;
        private string _mainText;
        private string _resultFileName;

        public ImportOssDoorResultViewModel(string fileName, string msgImport)
        {
            ResultImportMsg = msgImport;
            DisplayName = $"{"SOLTEDORPloy"}";
            MainText = $"{Properties.Resources.ResultImportOssDoor}{fileName}";
        }

        public string ResultImportMsg
        {
            get => _resultImportMsg;
            set
            {
                // Ordinal comparison means a change only in letter case, such as "a" to "A", still
                // counts and raises a notification.
                if (string.Equals(_resultImportMsg, value, StringComparison.Ordinal))
                    return;

                _resultImportMsg = value;
                OnPropertyChanged(PropertyNames.ResultImportMsg);
            }
        }
        public string MainText
        {
            get => _mainText;
            set
            {
                if (string.Equals(_mainText, value, StringComparison.Ordinal))
                    return;

                _mainText = value;
                OnPropertyChanged(PropertyNames.MainText);
            }
        }
        public string ResultFileName
        {
            get => _resultFileName;
            set
            {
                if (string.Equals(_resultFileName, value, StringComparison.Ordinal))
                    return;

                _resultFileName = value;
                OnPropertyChanged(PropertyNames.ResultFileName);
            }
        }

        public void Save()
        {
            // With Caliburn.Micro, the value passed to TryCloseAsync becomes the dialog result
            // when the screen is shown as a dialog.
            TryCloseAsync(true);
        }

        public void Finish()
        {
            if (MessageBox.Show(Properties.Resources.QuestionConfigurationResult, "OSS", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                TryCloseAsync(false);
            }
        }
    }
}
