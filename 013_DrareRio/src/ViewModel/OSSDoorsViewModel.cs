/*
 * Manages the device's OSS door list through soltedor: it shows the list, adds or edits a door
 * through a form, deletes one or all doors, and imports or exports the doors as XML. A set of
 * Visibility properties selects the visible panel, and each panel change assigns them together.
 * Changes are posted one door at a time, each followed by TaskHelper.WaitUntilServerCompletion.
 * Each batch then ends with a fresh GetOSSDoors request. DoorList is the sorted view bound to the
 * list.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Input;

using Caliburn.Micro;

using Microsoft.Win32;

using DrareRio.Interfaces;

using ImportExportOSS;
using ImportExportOSS.Entities;

using GarmeBexHelper;
using GarmeBexHelper.Caliburn;
using GarmeBex.Endpoints.GarmeBex.Security;
using GarmeBex.Endpoints.GarmeBex;
using GarmeBex.Entities;

namespace DrareRio.ViewModel
{
    public partial class OSSDoorsViewModel : Screen
    {

        #region Fields
        public ICommand WindowLoadedCommand { get; }
        public ICommand WindowUnLoadedCommand { get; }
        public ICollectionView DoorList { get; }
        /// <summary>
        /// List, Form, AddDoor, ModifyDoor, Loading and Export visibilities together act as one
        /// panel switch.
        /// </summary>
        public Visibility List_Visibility { get; set; }
        public Visibility Form_Visibility { get; set; }
        public Visibility AddDoor_Visibility { get; set; }
        public Visibility ModifyDoor_Visibility { get; set; }
        public Visibility LoadingVisiblity { get; set; }
        public Visibility Export_Visibility { get; set; }
        public string SiteId { get; set; }
        public string DoorId { get; set; }
        public string DoorGroup { get; set; }
        public string DefaultOpenDelay { get; set; }
        public string ExtendedOpenDelay { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string ImportFilePath { get; set; }
        public string ImportFileName { get; set; }
        public string ExportFileName { get; set; }
        public string ImportTooltip { get; set; }
        public string TemporyImportExportContent { get; set; }
        public double AngleLoadingIcon { get; set; }
        public string SelectedOSSDevice { get; set; }
        public List<string> OSSDevices { get; }
        public bool IsLoading { get; set; }
        #endregion

        #region Event Handlers

        //Get the list of OSS doors
        public void OnWindowLoaded() 
        {
            List_Visibility = Visibility.Visible;
            Form_Visibility = Visibility.Collapsed;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Collapsed;
            LoadingVisiblity = Visibility.Collapsed;
            Export_Visibility = Visibility.Collapsed;

            IsLoading = true;

            soltedor.GetOSSDoors(Response =>
            {
                // Once the door list has been returned, sorts it by the first entry of Groups,
                // descending.
                DoorList.SortDescriptions.Add(new SortDescription("Groups[0]", ListSortDirection.Descending));
                IsLoading = false;
            });
        }

        //Clean the list when the view is closed
        public void OnWindowUnLoaded() 
        {
            // Clears the list returned by GetOSSDoors; any exception from that call is swallowed
            // so unloading continues.
            try { this.soltedor.GetOSSDoors().Clear(); } catch (Exception) { }
            Form_Visibility = Visibility.Collapsed;
        }

        #endregion

        #region Methods

        //Open the door Modification form
        public void ModifyDoor(OSSDoor door)
        {
            List_Visibility = Visibility.Collapsed;
            Form_Visibility = Visibility.Visible;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Visible;
            LoadingVisiblity = Visibility.Collapsed;
            Export_Visibility = Visibility.Collapsed;

            // The form fields are strings, so the numeric delays are converted with ToString and
            // only the first group is shown; a door with null Groups leaves DoorGroup null.
            Name = door.Name;
            Description = door.Description;
            SiteId = door.Site;
            DoorId = door.ID;
            DoorGroup = door.Groups?.FirstOrDefault();
            DefaultOpenDelay = door.DefaultOpenDelay.ToString();
            ExtendedOpenDelay = door.ExtendedOpenDelay.ToString();
        }

        //Remove the selected door
        public async void RemoveDoor(OSSDoor door)
        {
            // Each step finishes before the next: delete, wait for the server to finish, then
            // request the list again with an empty callback.
            await soltedor.DeleteOSSDoor(door.ID);
            await TaskHelper.WaitUntilServerCompletion(soltedor);
            soltedor.GetOSSDoors(Response => { });
        }

        //Open the door addition form
        public void AddDoor()
        {
            List_Visibility = Visibility.Collapsed; 
            Form_Visibility = Visibility.Visible; 
            AddDoor_Visibility = Visibility.Visible; 
            ModifyDoor_Visibility = Visibility.Collapsed; 
            LoadingVisiblity = Visibility.Collapsed;
            Export_Visibility = Visibility.Collapsed;
            // Clearing every field starts the form empty, and Submit's null check then requires
            // each field to be filled.
            Name = null;
            Description = null;
            SiteId = null;
            DoorId = null;
            DoorGroup = null;
            DefaultOpenDelay = null;
            ExtendedOpenDelay = null;
        }

        //Return to the list
        public void Back()
        {
            List_Visibility = Visibility.Visible;
            Form_Visibility = Visibility.Collapsed;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Collapsed;
            LoadingVisiblity = Visibility.Collapsed;
            Export_Visibility = Visibility.Collapsed;

            this.ModifyDoor_Visibility = Visibility.Collapsed;
            this.AddDoor_Visibility = Visibility.Collapsed;
            // Besides resetting the panels, clears NavigationContent.
            this.NavigationContent = null;
        }

        //Submit the change
        public async void Submit()
        {
            // The list panel is shown before validation, so every outcome, errors included,
            // returns to the list.
            IsLoading = true;
            List_Visibility = Visibility.Visible;
            Form_Visibility = Visibility.Collapsed;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Collapsed;
            LoadingVisiblity = Visibility.Collapsed;
            Export_Visibility = Visibility.Collapsed;

            // All seven fields must be non-null. An empty string passes this test, but for the
            // three identifier fields it fails the length test below.
            if (SiteId != null && DoorId != null && DoorGroup != null && DefaultOpenDelay != null && ExtendedOpenDelay != null && Name != null && Description != null)
            {
                // Example: site 8 characters, door 8, group 2 posts; a group of 3 characters shows
                // MesCarac instead.
                if (SiteId.Length == 8 && DoorId.Length == 8 && DoorGroup.Length == 2)
                {
                    try
                    {
                        // The delays are converted inside the try, so non-numeric text throws
                        // FormatException and ends in the catch with the generic error dialog. The
                        // single group is sent as a one-element array.
                        await soltedor.PostOSSDoor(SiteId, DoorId, new[] { DoorGroup }, Convert.ToInt32(DefaultOpenDelay), Convert.ToInt32(ExtendedOpenDelay), Name, Description);
                        await TaskHelper.WaitUntilServerCompletion(soltedor);
                        soltedor.GetOSSDoors(Response => { });
                        // Site, door and group stay filled after a successful post; only the
                        // delays, name and description are cleared.
                        DefaultOpenDelay = null;
                        ExtendedOpenDelay = null;
                        Name = null;
                        Description = null;
                    }
                    catch
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesErrSubmit").ToString(), "ERROR");
                    }
                }
                else
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesCarac").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
                }
            }
            else
            {
                dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("MesFieldMissing").ToString(), Application.Current.FindResource("MesErrSubmit").ToString());
            }

            // Cleared on every path through the method, after the awaited post when there is one.
            IsLoading = false;
        }

        //Import an exported xml file
        public async void Import()
        {
            List_Visibility = Visibility.Collapsed;
            Form_Visibility = Visibility.Collapsed;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Collapsed;
            LoadingVisiblity = Visibility.Collapsed;
            Export_Visibility = Visibility.Visible;

            IsLoading = true;

            OpenFileDialog openFileDialog = new OpenFileDialog();
            openFileDialog.Filter = "*.xml|*.xml";
            openFileDialog.Title = "Open OSS doors.";
            Nullable<bool> res = openFileDialog.ShowDialog();
            if (res == true)
            {
                OSSImportExportFromXML import = new OSSImportExportFromXML();
                // Parsing happens locally. On success, each imported door is posted in file order
                // and waited on before the next.
                ImportResult resultImports = import.ImportOSSDoorsFromXML(openFileDialog.FileName);

                if (resultImports.Success)
                {
                    foreach (OSSDoor door in resultImports.OSSDoors)
                    {
                        await soltedor.PostOSSDoor(door.Site, door.ID, door.Groups, door.DefaultOpenDelay, door.ExtendedOpenDelay, door.Name, door.Description);
                        await TaskHelper.WaitUntilServerCompletion(soltedor);
                    }
                    soltedor.GetOSSDoors(Response => { });
                }
                else if (resultImports.Errors.Count > 0)
                {
                    int countLine = 0;

                    foreach (Error error in resultImports.Errors)
                    {
                        countLine = error.Line == 0 ? 0 : countLine + 1;
                    }

                    if (countLine == 0)
                    {
                        // The text depends on the Language entry of
                        // Application.Current.Properties: English when it equals English, French
                        // otherwise.
                        dialog.showDialog(Application.Current.MainWindow, (Application.Current.Properties["Language"] as string == "English") ? "There is no entry in this file. No import has been made." : "Il n'y a pas d'entrée dans ce fichier. Aucun import n'a été effectué.", Application.Current.FindResource("MesErrExport").ToString());
                    }
                    else
                    {
                        dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("ErrExport").ToString(), Application.Current.FindResource("MesErrExport").ToString());
                    }

                    // Errors with a message are appended to TemporyImportExportContent, with the
                    // line number when it is non-zero. Nothing here clears that text, so it keeps
                    // earlier imports.
                    foreach (Error error in resultImports.Errors)
                    {
                        if (error.Message != null && error.Line != 0)
                        {
                            TemporyImportExportContent += error.Message + " at Line " + error.Line + "\n";
                        }
                        else if (error.Message != null)
                        {
                            TemporyImportExportContent += error.Message + "\n";
                        }
                    }
                }

                // Every import attempt with a chosen file ends here with IsLoading cleared.
                IsLoading = false;
            }
            else if (res == false)
            {
                IsLoading = false;
                return;
            }
        }

        //Delete every doors
        public async void DeleteAllDoors()
        {
            // IsLoading is set here and cleared once the deletion finishes.
            IsLoading = true;

            List_Visibility = Visibility.Visible;
            Form_Visibility = Visibility.Collapsed;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Collapsed;
            Export_Visibility = Visibility.Collapsed;
            LoadingVisiblity = Visibility.Collapsed;

            // The door list is read synchronously from soltedor before anything is deleted.
            IList<OSSDoor> doors = soltedor.GetOSSDoors();

            foreach (OSSDoor door in doors)
            {
                // Doors whose Detector is Virtual are kept; every other door is deleted one at a
                // time, each deletion awaited and waited on before the next.
                if (door.Detector != "Virtual")
                {
                    await soltedor.DeleteOSSDoor(door.ID);
                    await TaskHelper.WaitUntilServerCompletion(soltedor);
                }
            }
            soltedor.GetOSSDoors(Response => { });
            IsLoading = false;
        }

        //Export to an xml file
        public void Export()
        {
            List_Visibility = Visibility.Collapsed;
            Form_Visibility = Visibility.Collapsed;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Collapsed;
            LoadingVisiblity = Visibility.Collapsed;
            Export_Visibility = Visibility.Visible;

            // The list is read before the file is chosen, so the export holds the doors known at
            // that moment.
            IList<OSSDoor> doors = soltedor.GetOSSDoors();

            SaveFileDialog saveFileDialog = new SaveFileDialog();
            saveFileDialog.Filter = "*.xml|*.xml";
            saveFileDialog.Title = "Save OSS doors.";
            // Default name is OSSDoors_ plus the MMddyyyyhhmmss stamp; a time of 15:05:09 gives
            // the time part 030509.
            saveFileDialog.FileName = "OSSDoors_" + DateTime.Now.ToString("MMddyyyyhhmmss");
            Nullable<bool> res = saveFileDialog.ShowDialog();

            if (res == true)
            {
                IsLoading = true;
                
                // OSSImportExportToXML.Export returns false on failure; either outcome is reported
                // in a dialog before IsLoading is cleared.
                if (!OSSImportExportToXML.Export(saveFileDialog.FileName.ToString(CultureInfo.CurrentCulture), doors))
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("ErrExport").ToString(), Application.Current.FindResource("MesErrExport").ToString());

                }
                else
                {
                    dialog.showDialog(Application.Current.MainWindow, Application.Current.FindResource("DoorsSuccess").ToString(), Application.Current.FindResource("MesSuccessExport").ToString());
                }
                IsLoading = false;
            }
        }

        //Extract the informations of the configuration
        public void CheckConfiguration()
        {
            // Shows only the loading panel and requests the configuration; the callback takes no
            // action for any version.
            LoadingVisiblity = Visibility.Visible;
            IsLoading = true;
            List_Visibility = Visibility.Collapsed;
            Form_Visibility = Visibility.Collapsed;
            AddDoor_Visibility = Visibility.Collapsed;
            ModifyDoor_Visibility = Visibility.Collapsed;
            Export_Visibility = Visibility.Collapsed;

            soltedor.GetOSSConfiguration(Response =>
            {
                if (Response.Result.Version == 1)
                {

                }
            });
        }

        //Rotate loading icon gradually
        public void RotateLoadIcon()
        {
            // Runs on the caller's thread, turning the angle by one degree per pass and raising
            // both change events, until LoadingVisiblity becomes Collapsed.
            while (LoadingVisiblity != Visibility.Collapsed)
            {
                AngleLoadingIcon -= 1;
                NotifyOfPropertyChange(() => AngleLoadingIcon);
                NotifyOfPropertyChange(() => LoadingVisiblity);
            }
        }
        
        #endregion
    }
}
