/*
 * Shows backend system details: component versions, general system info, memory figures and
 * mounted partitions. The constructor sends two requests to GarmeBexHelper, each with its own
 * callback. Each callback fills its dictionary or list, refreshes the matching collection view,
 * sets its received flag and raises a notification for every property. The visibility properties
 * keep the loading indicator shown until both flags are set, then show the content instead.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using GarmeBex.Entities.SystemEntities;
using DrareRio.Manager;
using DrareRio.Resources;
using Prism.Commands;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Windows;
using System.Windows.Data;

namespace DrareRio.ViewModel
{
    internal class SystemInfoViewModel : Screen
    {
        private Dictionary<string, string> _componentList;
        private Dictionary<string, string> _systemInfoList;
        private Dictionary<string, string> _memoryInfoList;
        private List<MountedElement> _montedElementList;

        /// <summary>
        /// Each flag is set by its callback whether or not data came back, so a null reply still
        /// ends the loading state.
        /// </summary>
        bool _componentsReceived = false;
        bool _statusReceived = false;

        public SystemInfoViewModel()
        {
            GarmeBexHelper.GetSystemComponentsVersion(DisplayComponentVersion);
            GarmeBexHelper.GetSystemStatus(Displaystatus);

            _componentList = new Dictionary<string, string>();
            _systemInfoList = new Dictionary<string, string>();
            _memoryInfoList = new Dictionary<string, string>();
            _montedElementList = new List<MountedElement>();
        }
        #region Properties
        /// <summary>
        /// GetDefaultView returns the same default view each time for the same dictionary, so
        /// calling Refresh on it re-reads entries added later.
        /// </summary>
        public ICollectionView ComponentsList
        {
            get
            {
                if (_componentList == null)
                    return null;

                else
                    return CollectionViewSource.GetDefaultView(_componentList);
            }
        }

        public ICollectionView SystemInfoList
        {
            get
            {
                if (_systemInfoList == null)
                    return null;

                else
                    return CollectionViewSource.GetDefaultView(_systemInfoList);
            }
        }

        public ICollectionView MemoryInfoList
        {
            get
            {
                if (_memoryInfoList == null)
                    return null;

                else
                    return CollectionViewSource.GetDefaultView(_memoryInfoList);
            }
        }

        public ICollectionView MountedElementList
        {
            get
            {
                if (_montedElementList == null)
                    return null;

                else
                    return CollectionViewSource.GetDefaultView(_montedElementList);
            }
        }
        #endregion

        #region Methods
        private void Displaystatus(SystemStatus status)
        {
            if (status?.Info?.Info is SystemInfo info)
            {
                // Each public property of SystemInfo becomes one row keyed by its name; a value
                // that is not a string is stored as null because of the as cast. Dictionary.Add
                // throws on a repeated key, so this path expects to run once.
                foreach (var prop in info.GetType().GetProperties())
                {
                    _systemInfoList.Add(prop.Name, prop.GetValue(info) as string);
                }

                SystemInfoList.Refresh();
            }

            if (status?.Memory?.Memory is MemoryInfo memory)
            {
                // Byte counts become Mo strings, while Percent is kept exactly as received.
                _memoryInfoList.Add("Used", ConvertToMo(memory.Used));
                _memoryInfoList.Add("Free", ConvertToMo(memory.Free));
                _memoryInfoList.Add("Total", ConvertToMo(memory.Total));
                _memoryInfoList.Add("Percent", memory.Percent);

                MemoryInfoList.Refresh();
            }

            if (status?.FileSystem?.Mount is IEnumerable<MountedElement> list)
            {
                _montedElementList.AddRange(list);

                MountedElementList.Refresh();
            }
            foreach(MountedElement mount in _montedElementList)
            {
                // Sizes are rewritten in place on the MountedElement objects held in the list,
                // replacing byte counts with Mo strings.
                mount.PartitionInfo.Used = ConvertToMo(mount.PartitionInfo.Used);
                mount.PartitionInfo.Free = ConvertToMo(mount.PartitionInfo.Free);
                mount.PartitionInfo.Total = ConvertToMo(mount.PartitionInfo.Total);
            }

            _statusReceived = true;
            // An empty name notifies every property, which makes bindings re-read InfoVisibility
            // and LoadingVisibility.
            NotifyOfPropertyChange(string.Empty);
        }
       
        string ConvertToMo(string nbr)
        {
            try
            {
                // Integer division by 1024 twice truncates: "5242880" gives "5 Mo" and "1572864"
                // (1.5 MiB) gives "1 Mo".
                long longresult = (long.Parse(nbr) / 1024) / 1024;
                return string.Format("{0} Mo", longresult);
            }
            catch (Exception)
            {
                // Any parse failure, including null, non-numeric text or a value beyond the range
                // of long, is shown as "?".
                return "?";
            }
        }
        private void DisplayComponentVersion(IEnumerable<SystemComponentVersion> components)
        {
            if (components != null)
            {
                foreach (var component in components)
                {
                    // Keyed by component name; a repeated name makes Add throw.
                    _componentList.Add(component.Component, component.Version);
                }

                ComponentsList.Refresh();
            }

            _componentsReceived = true;
            NotifyOfPropertyChange(string.Empty);
        }

        public Visibility InfoVisibility
        {
            get
            {
                // Visible only after both callbacks have run; LoadingVisibility below is its exact
                // opposite.
                if (_componentsReceived && _statusReceived)
                    return Visibility.Visible;

                else
                    return Visibility.Hidden;
            }
        }

        public Visibility LoadingVisibility
        {
            get
            {
                if (_componentsReceived && _statusReceived)
                    return Visibility.Hidden;

                else
                    return Visibility.Visible;
            }
        }
        #endregion
    }
}
