/*
 * Singleton that keeps the named device filters and the free-text search, and calls
 * DevicesModel.ApplyFilter after each change. Filters are grouped under a caption (TPS, topology,
 * status). Within a group, activating one entry turns its siblings into match-nothing statements.
 * UpdateFilter rebuilds FilterDataType from the first enabled entry of _device_data_type before
 * pushing the change to DevicesModel.
 */
using DrareRio.Entities;
using DrareRio.Model;
using ExpressionBuilder.Generics;
using System;
using System.Collections.Generic;
using System.Linq;

namespace DrareRio.Manager
{
    public class DevicesFilterManager
    {
        #region Singleton
        static DevicesFilterManager()
        { }

        private static readonly DevicesFilterManager instance = new DevicesFilterManager();

        public static DevicesFilterManager Instance
        {
            get { return instance; }
        }
        #endregion

        #region Public properties
        /// <summary>
        /// Exposes the live dictionary. Activating an entry replaces that group's inner dictionary,
        /// so readers must fetch it again to see the change.
        /// </summary>
        public Dictionary<string, Dictionary<string, FilterStatement<DeviceEntity>>> ListOfFilters { get { return _list_of_filters; } }
        public Filter<DeviceEntity> FilterDataType { get { return this._current_filter_data_type; } }
        #endregion

        #region Public methods

        /// <summary>
        /// Builds a case-insensitive substring test over Id, Name, StoredLastActivity and Battery,
        /// so "12" matches an Id of "rfnm12". Empty text resets the test to match everything.
        /// </summary>
        public void Search(string searchText)
        {
            if (searchText == string.Empty)
            {
                this._search_filter = new FilterStatement<DeviceEntity>(o => true);
                UpdateFilter();
            }
            else
            {
                this._search_filter = new FilterStatement<DeviceEntity>(element =>
                    element.Id.ToLowerInvariant().Contains(searchText.ToLowerInvariant()) ||
                    element.Name.ToLowerInvariant().Contains(searchText.ToLowerInvariant()) ||
                    element.StoredLastActivity.ToString().ToLowerInvariant().Contains(searchText.ToLowerInvariant()) ||
                    element.Battery.ToString().ToLowerInvariant().Contains(searchText.ToLowerInvariant())
                    );

                UpdateFilter();
            }
        }

        /// <summary>
        /// Acts only on known group and entry names; anything else is ignored without error.
        /// </summary>
        public void ActivateOrDeactivateFilter(string groupName, string name, FilterStatement<DeviceEntity> filter, bool isActivate)
        {
            if (this._list_of_filters.TryGetValue(groupName, out var group))
            {
                if (group.TryGetValue(name, out var stmt))
                {
                    this._list_of_filters[groupName][name] = filter;
                    if (isActivate)
                    {
                        // Activating makes every other entry in the group reject all devices. For
                        // example, activating Online in the status group leaves Offline, Coupled
                        // and Uncoupled as d => false, then puts the given filter on Online.
                        group = group.ToDictionary(k => k.Key, v => new FilterStatement<DeviceEntity>(d => false));
                        this._list_of_filters[groupName] = group;
                        this._list_of_filters[groupName][name] = filter;
                    }
                    else
                    {
                        // Deactivating stores a match-all statement; this branch does not keep the
                        // filter argument.
                        this._list_of_filters[groupName][name] = new FilterStatement<DeviceEntity>(d => true);
                    }
                    UpdateFilter();
                }
            }
        }

        public void UpdateFilter()
        {
            // Takes the first type whose flag is true. If none is true, FirstOrDefault yields a
            // default pair with a null key.
            var curDataType = this._device_data_type.FirstOrDefault(kv => kv.Value == true).Key;
            // Compares the exact runtime type with ==, so a base-type key does not match
            // subclasses.
            this._current_filter_data_type = new Filter<DeviceEntity>(device => device.GetType() == curDataType);

            // DevicesModel.ApplyFilter copies its filtered list into its current list.
            DevicesModel.Instance.ApplyFilter();
        }
        #endregion
        #region Private members
        /// <summary>
        /// The TPS group starts empty. Its entries cannot be toggled until they are added, because
        /// ActivateOrDeactivateFilter ignores unknown names.
        /// </summary>
        private Dictionary<string, Dictionary<string, FilterStatement<DeviceEntity>>> _list_of_filters =
            new Dictionary<string, Dictionary<string, FilterStatement<DeviceEntity>>>()
        {
            {Resources.StringResource.DeviceFilterCaption_TPS,
                new Dictionary<string, FilterStatement<DeviceEntity>>()
                {
                }
            },

            {Resources.StringResource.Display_Topology,
                new Dictionary<string, FilterStatement<DeviceEntity>>()
                {
                    {
                        Resources.StringResource.DeviceType_RFNM,
                        new FilterStatement<DeviceEntity>(device => device is RfnmEntity)
                    },
                    {
                        Resources.StringResource.DeviceType_ACM,
                        new FilterStatement<DeviceEntity>(device => device is AcmEntity)
                    },
                    {
                        Resources.StringResource.DeviceType_Cylinder,
                        new FilterStatement<DeviceEntity>(device => device is CylinderEntity)
                    }
                }
            },
            {Resources.StringResource.Display_Status,
                new Dictionary<string, FilterStatement<DeviceEntity>>()
                {
                    {
                        Resources.StringResource.StatusFilter_Online,
                        new FilterStatement<DeviceEntity>(device => device.IsOnline == true)
                    },
                    {
                        Resources.StringResource.StatusFilter_Offline,
                        new FilterStatement<DeviceEntity>(device => device.IsOnline == false)
                    },
                    {
                        Resources.StringResource.StatusFilter_Coupled,
                        new FilterStatement<DeviceEntity>(device => device.IsCoupled == true)
                    },
                    {
                        Resources.StringResource.StatusFilter_Uncoupled,
                        new FilterStatement<DeviceEntity>(device => device.IsCoupled == false)
                    }
                }
            },
        };

        /// <summary>
        /// Both start as match-all, so no device is excluded before any search or update.
        /// </summary>
        private FilterStatement<DeviceEntity> _search_filter = new FilterStatement<DeviceEntity>(o => true);
        private Filter<DeviceEntity> _current_filter_data_type = new Filter<DeviceEntity>(d => true);
        /// <summary>
        /// Only DeviceEntity is registered, and it is enabled.
        /// </summary>
        private Dictionary<Type, bool> _device_data_type =
            new Dictionary<Type, bool>()
        {
                {typeof(DeviceEntity), true}
        };
        #endregion
    }
}
