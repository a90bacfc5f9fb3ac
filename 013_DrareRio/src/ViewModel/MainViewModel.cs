/*
 * Runs the main shell window after login. On load it places an OverViewModel in MainContent. Its
 * menu actions talk to the device through soltedor, either with empty callbacks (shutdown,
 * restore, reboot) or with callbacks that write downloaded data to disk. Backup and the log
 * exports use standard save dialogs; when they succeed they swap NavigationContent for an
 * ExportImportSuccessfulViewModel and raise change events for NavigationVisibility and
 * NavigationContent so the side panel refreshes. The log requests share one pattern: a first
 * request, then, if it reports records but returns no columns, a second request passing 0 and
 * TotalCount. Message boxes raised from callbacks go through the application dispatcher.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Input;
using Caliburn.Micro;
using DrareRio.Interfaces;
using DrareRio.NavigationViewModel;
using DrareRio.Requests;
using DrareRio.Services;
using GarmeBexHelper.Caliburn;
using GarmeBexHelper;
using System.Globalization;
using System.Resources;
using DrareRio.Entities;
using DrareRio.View;
using Microsoft.Win32;

namespace DrareRio.ViewModel
{
    public partial class MainViewModel : Screen, IShell
    {

        #region Fields

        #endregion

        #region Constructors

        #endregion

        #region Properties
        public Visibility WindowVisibility { get; set; }
        public IScreen MainContent { get; set; }
        /// <summary>
        /// Each assignment in this class is followed by explicit change notifications for
        /// NavigationVisibility and NavigationContent.
        /// </summary>
        public INavigationViewModel NavigationContent { get; set; }
        /// <summary>
        /// Raises the NavigationVisibility change first. It then sets the Tag of the
        /// PART_ButtonPanel element in the main window to the ImageClose resource when the panel is
        /// visible, or to ImagePanel when it is hidden. The element must exist: the null-forgiving
        /// operator only silences the compiler, so a missing element throws at the assignment.
        /// </summary>
        public void ToogleNavigationChecked()
        {
            NotifyOfPropertyChange(() => NavigationVisibility);
            if (NavigationVisibility == Visibility.Visible)
                DependencyObjectHelper.FindChild<MainView>(Application.Current?.MainWindow, "PART_ButtonPanel")!.Tag = Application.Current.FindResource("ImageClose");
            else
                DependencyObjectHelper.FindChild<MainView>(Application.Current?.MainWindow, "PART_ButtonPanel")!.Tag = Application.Current.FindResource("ImagePanel");
        }
        public DrawingBrush ButtonPanelDrawing { get; }
        /// <summary>
        /// Starts Collapsed; ToogleNavigationChecked reads it to choose the button image.
        /// </summary>
        public Visibility NavigationVisibility { get; set; } = Visibility.Collapsed;

        /// <summary>
        /// Static, so one value is shared by every MainViewModel instance rather than held per
        /// window.
        /// </summary>
        public static string IP { get; set; }
        public static string User { get; set; }
        public static string Password { get; set; }

        public ICommand WindowLoadedCommand { get; }
        public ICommand WindowUnloadedCommand { get; }
        #endregion

        #region Event Handlers
        /// <summary>
        /// MainContent is filled only once the window has loaded, and the change is announced by
        /// hand.
        /// </summary>
        public void OnWindowLoaded()
        {
            MainContent = new OverViewModel();
            NotifyOfPropertyChange(() => MainContent);
        }
        /// <summary>
        /// Ends the device session through soltedor when the window is unloaded.
        /// </summary>
        public void OnWindowUnloaded() 
            => soltedor.FinishSession();
        #endregion

        #region Methods
        public void ConfigureRFNM()
        {
        }

        public void Language()
        {
            
        }

        /// <summary>
        /// Only raises change events and changes neither property itself, so callers must set them
        /// first.
        /// </summary>
        public void ExtendNavigation()
        { 
            NotifyOfPropertyChange(() => NavigationVisibility);
            NotifyOfPropertyChange(() => NavigationContent);
        }
        
        public void Shutdown()
        {
            // The response callback is empty, so the result of the request is discarded; Restore
            // and Reboot below work the same way.
            soltedor.Shutdown(Response => { });
        }
        public void Restore()
        {
            soltedor.Restore(Response => { });
        }
        /// <summary>
        /// Exports a backup to a .bin file chosen by the user. The export itself is done by
        /// WPFExportImport.ExportBackup, which reports success as a bool.
        /// </summary>
        public void Backup()
        {
            SaveFileDialog saveFileDialog = new SaveFileDialog();
            saveFileDialog.Filter = "*.bin|*.bin";
            saveFileDialog.Title = "Save backup file";
            // The stamp uses hh, a 12-hour hour with no AM/PM marker, so 15:05:09 and 03:05:09
            // both give the time part 030509.
            saveFileDialog.FileName = $"backup_{DateTime.Now.ToString("MMddyyyyhhmmss")}.bin";
            Nullable<bool> res = saveFileDialog.ShowDialog();

            // ShowDialog returns a nullable bool; comparing with true treats both false and null
            // as cancelled, in which case nothing happens.
            if (res == true)
            {
                string FilePath = saveFileDialog.FileName.ToString(CultureInfo.CurrentCulture);
                if (!WPFExportImport.ExportBackup(FilePath))
                {
                    MessageBox.Show("Error during the export", "Export", MessageBoxButton.OK, MessageBoxImage.Error);
                }
                else
                {
                    // Success replaces the side panel with the success view; failure only shows a
                    // message box and leaves the panel as it was.
                    this.NavigationContent = new ExportImportSuccessfulViewModel();
                    NotifyOfPropertyChange(() => NavigationVisibility);
                    NotifyOfPropertyChange(() => NavigationContent);
                }
            }
        }
        public void SelectDoorFile()
        {
        }

        public void Reboot()
        {
            soltedor.Reboot(Response => { });
        }

        public void SystemInfo()
        {
            // Opens the information view as its own window; nothing here waits for it.
            new InformationViewModel().Show();
        }

        /// <summary>
        /// Downloads the configuration and event logs as text into a new folder beside the chosen
        /// file. Only the folder of the chosen path is used. Files go into a subfolder named
        /// saveDir- plus a timestamp, written by LogFile.CreateFile under the names Config and
        /// Event. The two branches below differ only in that the second one creates the subfolder
        /// first.
        /// </summary>
        public void GetLogs()
        {
            SaveFileDialog saveFileDialog = new SaveFileDialog();
            saveFileDialog.Filter = "*.text|*.text";
            saveFileDialog.Title = "Save Logs file";
            saveFileDialog.FileName = $"logs_{DateTime.Now.ToString("MMddyyyyhhmmss")}.text";
            Nullable<bool> res = saveFileDialog.ShowDialog();

            // Both flags start true and are overwritten only when a callback calls
            // LogFile.CreateFile. A request that ends in an error box or finds no logs therefore
            // leaves its flag true.
            bool resConfig = true;
            bool resEvent = true;

            if (res == true)
            {
                string FilePath = saveFileDialog.FileName.ToString(CultureInfo.CurrentCulture);
                // The folder name uses the same MMddyyyyhhmmss stamp as the file names. Two
                // exports twelve hours apart on the same day, such as 03:05:09 and 15:05:09, give
                // the same name, and the existing-folder branch then writes into that folder.
                string dir = "saveDir" + "-"+ DateTime.Now.ToString("MMddyyyyhhmmss");
                // Paths are joined with a forward slash, which Windows file APIs accept as a
                // separator.
                if (System.IO.Directory.Exists(Path.GetDirectoryName(FilePath) + "/" + dir))
                {
                    try
                    {
                        soltedor.GetConfigurationLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, Response =>
                        {
                            // Status 0 with columns means the reply already holds the records, so
                            // they are written straight away.
                            if (Response.Status == 0 && Response.Columns.Length > 0)
                            {
                                resConfig = LogFile.CreateFile("Config", Response, Path.GetDirectoryName(FilePath) + "/" + dir);
                            }
                            else if (Response.Status != 0)
                            {
                                // A non-zero status counts as failure. The box is shown through
                                // the application dispatcher because it is raised from inside a
                                // callback.
                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    MessageBox.Show("Get config logs failed", "Configuration", MessageBoxButton.OK, MessageBoxImage.Error);
                                });
                            }
                            else if (Response.Status == 0 && Response.Columns.Length == 0 && Response.TotalCount > 0)
                            {
                                // Status 0, no columns and a positive TotalCount means the first
                                // reply only reported a count. The logs are therefore requested
                                // again, passing 0 and TotalCount as the extra arguments, and are
                                // written only if this reply has status 0 and columns.
                                soltedor.GetConfigurationLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, 0, Response.TotalCount, Response =>
                                {
                                    if (Response.Status == 0 && Response.Columns.Length > 0)
                                    {
                                        resConfig = LogFile.CreateFile("Config", Response, Path.GetDirectoryName(FilePath) + "/" + dir);
                                    }
                                    else
                                    {
                                        Application.Current.Dispatcher.Invoke(() =>
                                        {
                                            MessageBox.Show("Get config logs failed", "Configuration", MessageBoxButton.OK, MessageBoxImage.Error);
                                        });
                                    }
                                });
                            }
                            else
                            {
                                // Reached when the status is 0 and there are neither columns nor a
                                // positive TotalCount, meaning there are no logs.
                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    MessageBox.Show("No configuration logs", "Event", MessageBoxButton.OK, MessageBoxImage.Error);
                                });
                            }

                        });
                        // Event logs get the same four-way handling as the configuration logs
                        // above, writing a file named Event.
                        soltedor.GetEventLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, Response =>
                        {
                            if (Response.Status == 0 && Response.Columns.Length > 0)
                            {
                                resEvent = LogFile.CreateFile("Event", Response, Path.GetDirectoryName(FilePath) + "/" + dir);
                            }
                            else if (Response.Status != 0)
                            {
                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    MessageBox.Show("Get event logs failed", "Event", MessageBoxButton.OK, MessageBoxImage.Error);
                                });
                            }
                            else if (Response.Status == 0 && Response.Columns.Length == 0 && Response.TotalCount > 0)
                            {
                                soltedor.GetEventLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, 0, Response.TotalCount, Response =>
                                {
                                    if (Response.Status == 0 && Response.Columns.Length > 0)
                                    {
                                        resEvent = LogFile.CreateFile("Event", Response, Path.GetDirectoryName(FilePath) + "/" + dir);
                                    }
                                    else
                                    {
                                        Application.Current.Dispatcher.Invoke(() =>
                                        {
                                            MessageBox.Show("Get event logs failed", "Event", MessageBoxButton.OK, MessageBoxImage.Error);
                                        });
                                    }
                                });
                            }
                            else
                            {
                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    MessageBox.Show("No event logs", "Event", MessageBoxButton.OK, MessageBoxImage.Error);
                                });
                            }

                        });

                        // The success view appears only if neither flag has been set false by
                        // LogFile.CreateFile by the time this line runs.
                        if (resConfig == true && resEvent == true)
                        {
                            NavigationContent = new ExportImportSuccessfulViewModel();
                            NotifyOfPropertyChange(() => NavigationVisibility);
                            NotifyOfPropertyChange(() => NavigationContent);
                        }
                    }
                    catch (Exception)
                    {
                        // The exception is rethrown unchanged, so a failure in a request or in
                        // creating the folder propagates to the caller of GetLogs.
                        throw;
                    }
                }
                else
                {
                    try
                    {
                        // Creates the timestamped subfolder before any request, so
                        // LogFile.CreateFile has a target folder to write into.
                        System.IO.Directory.CreateDirectory(Path.GetDirectoryName(FilePath) + "/" + dir);
                        soltedor.GetConfigurationLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, Response =>
                        {
                            if (Response.Status == 0 && Response.Columns.Length > 0)
                            {
                                resConfig = LogFile.CreateFile("Config", Response, Path.GetDirectoryName(FilePath) + "/" + dir);
                            }
                            else if (Response.Status != 0)
                            {
                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    MessageBox.Show("Get config logs failed", "Configuration", MessageBoxButton.OK, MessageBoxImage.Error);
                                });
                            }
                            else if (Response.Status == 0 && Response.Columns.Length == 0 && Response.TotalCount > 0)
                            {
                                soltedor.GetConfigurationLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, 0, Response.TotalCount, Response =>
                                {
                                    if (Response.Status == 0 && Response.Columns.Length > 0)
                                    {
                                        resConfig = LogFile.CreateFile("Config", Response, Path.GetDirectoryName(FilePath) + "/" + dir);
                                    }
                                    else
                                    {
                                        Application.Current.Dispatcher.Invoke(() =>
                                        {
                                            MessageBox.Show("Get config logs failed", "Configuration", MessageBoxButton.OK, MessageBoxImage.Error);
                                        });
                                    }
                                });
                            }
                            else
                            {
                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    MessageBox.Show("No configuration logs", "Configuration", MessageBoxButton.OK, MessageBoxImage.Error);
                                });
                            }


                        });
                        soltedor.GetEventLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, Response =>
                        {
                            if (Response.Status == 0 && Response.Columns.Length > 0)
                            {
                                resEvent = LogFile.CreateFile("Event", Response, Path.GetDirectoryName(FilePath) + "/" + dir);
                            }
                            else if (Response.Status != 0)
                            {
                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    MessageBox.Show("Get event logs failed", "Event", MessageBoxButton.OK, MessageBoxImage.Error);
                                });
                            }
                            else if (Response.Status == 0 && Response.Columns.Length == 0 && Response.TotalCount > 0)
                            {
                                soltedor.GetEventLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, 0, Response.TotalCount, Response =>
                                {
                                    if (Response.Status == 0 && Response.Columns.Length > 0)
                                    {
                                        resEvent = LogFile.CreateFile("Event", Response, Path.GetDirectoryName(FilePath) + "/" + dir);
                                    }
                                    else
                                    {
                                        Application.Current.Dispatcher.Invoke(() =>
                                        {
                                            MessageBox.Show("Get event logs failed", "Event", MessageBoxButton.OK, MessageBoxImage.Error);
                                        });
                                    }
                                });
                            }
                            else
                            {
                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    MessageBox.Show("No event logs", "Event", MessageBoxButton.OK, MessageBoxImage.Error);
                                });
                            }

                        });
                        if (resConfig == true && resEvent == true)
                        {
                            NavigationContent = new ExportImportSuccessfulViewModel();
                            NotifyOfPropertyChange(() => NavigationVisibility);
                            NotifyOfPropertyChange(() => NavigationContent);
                        }
                    }
                    catch (Exception)
                    {
                        throw;
                    }
                }
            }
        }

        /// <summary>
        /// Unlike GetLogs, this asks for the save location only after the device has answered, and
        /// it writes the raw Response.Data bytes instead of going through LogFile. It uses the same
        /// count-only retry when the first reply has status 0, no columns and a positive
        /// TotalCount.
        /// </summary>
        public void ConfigLogs()
        {
            soltedor.GetConfigurationLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, Response =>
            {
                if (Response.Status == 0 && Response.Columns.Length > 0)
                {
                    SaveFileDialog saveFileDialog = new SaveFileDialog();
                    saveFileDialog.Filter = "*.text|*.text";
                    saveFileDialog.Title = "Save Configuration Logs file";
                    saveFileDialog.FileName = $"config_logs_{DateTime.Now.ToString("MMddyyyyhhmmss")}.text";
                    // The dialog opens from inside the response callback, so it appears only when
                    // there is data to save; cancelling discards the downloaded data.
                    Nullable<bool> res = saveFileDialog.ShowDialog();
                    if (res == true)
                    {
                        string FilePath = saveFileDialog.FileName.ToString(CultureInfo.CurrentUICulture);
                        // FileMode.Create truncates an existing file, so choosing an existing name
                        // replaces its contents.
                        FileStream fileStream = new FileStream(FilePath, FileMode.Create);
                        byte[] data = Response.Data;
                        fileStream.Write(data, 0, data.Length);
                        fileStream.Close();

                        // The view-model update goes through the application dispatcher because it
                        // runs inside the callback.
                        Application.Current.Dispatcher.Invoke(() =>
                        {
                            NavigationContent = new ExportImportSuccessfulViewModel();
                            NotifyOfPropertyChange(() => NavigationVisibility);
                            NotifyOfPropertyChange(() => NavigationContent);
                        });
                    }
                }          
                else if (Response.Status != 0)
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        MessageBox.Show("Get config logs failed", "Configuration", MessageBoxButton.OK, MessageBoxImage.Error);
                    });
                }
                else if (Response.Status == 0 && Response.Columns.Length == 0 && Response.TotalCount > 0)
                {
                    // Second request, passing 0 and TotalCount. Its reply must have status 0 and
                    // columns; otherwise the failure box is shown.
                    soltedor.GetConfigurationLogs(GarmeBex.Endpoints.GarmeBex.Logs.DownloadFormat.FormatType.Text, 0, Response.TotalCount, Response =>
                    {
                        if (Response.Status == 0 && Response.Columns.Length > 0)
                        {
                            SaveFileDialog saveFileDialog = new SaveFileDialog();
                            saveFileDialog.Filter = "*.text|*.text";
                            saveFileDialog.Title = "Save Configuration Logs file";
                            saveFileDialog.FileName = $"config_logs_{DateTime.Now.ToString("MMddyyyyhhmmss")}.text";
                            Nullable<bool> res = saveFileDialog.ShowDialog();
                            if (res == true)
                            {
                                string FilePath = saveFileDialog.FileName.ToString(CultureInfo.CurrentUICulture);
                                FileStream fileStream = new FileStream(FilePath, FileMode.Create);
                                byte[] data = Response.Data;
                                fileStream.Write(data, 0, data.Length);
                                fileStream.Close();

                                Application.Current.Dispatcher.Invoke(() =>
                                {
                                    NavigationContent = new ExportImportSuccessfulViewModel();
                                    NotifyOfPropertyChange(() => NavigationVisibility);
                                    NotifyOfPropertyChange(() => NavigationContent);
                                });
                            }
                        }
                        else
                        {
                            Application.Current.Dispatcher.Invoke(() =>
                            {
                                MessageBox.Show("Get config logs failed", "Configuration", MessageBoxButton.OK, MessageBoxImage.Error);
                            });
                        }
                    });
                }
                else
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        MessageBox.Show("No configuration logs", "Configuration", MessageBoxButton.OK, MessageBoxImage.Error);
                    });
                }
            });
        }

        /// <summary>
        /// Saves the session log. The target path is chosen first. GetSessionLogsAsync is then
        /// called with text format and zero for both numeric arguments, and its callback writes the
        /// returned Data bytes to that path.
        /// </summary>
        public void OpenAPILogs()
        {
            // logs stays null until the callback runs; it is read inside the callback.
            LogsResponsePage<Message> logs = null;

            SaveFileDialog saveFileDialog = new SaveFileDialog();
            saveFileDialog.Filter = "*.text|*.text";
            saveFileDialog.Title = "Save System Logs file";
            saveFileDialog.FileName = $"open_api_logs_{DateTime.Now.ToString("MMddyyyyhhmmss")}.text";
            Nullable<bool> res = saveFileDialog.ShowDialog();
            if (res == true)
            {
                string FilePath = saveFileDialog.FileName.ToString(CultureInfo.CurrentUICulture);
                soltedor.GetSessionLogsAsync(GarmeBex.Endpoints.GarmeBex.Logs.LogFormat.FormatType.Text, 0, 0, Response =>
                {
                    logs = Response;
                    // FileMode.Create replaces any file at the chosen path; unlike ConfigLogs, no
                    // success view is shown afterwards.
                    FileStream fileStream = new FileStream(FilePath, FileMode.Create);
                    // logs is read once the callback has delivered it.
                    byte[] data = logs.Data;
                    fileStream.Write(data, 0, data.Length);
                    fileStream.Close();
                });
            }

        }
        #endregion
    }
}
