/*
 * Keeps the filter for the device data grid by combining a free-text search with option filters
 * the user turns on or off, grouped by category. Four dictionaries hold ready-made statements for
 * device type, status, battery and access mode, and ListOfFilters exposes them under localized
 * group names. Search and ActivateOrDeactivateFilter only change the shared state (the search text
 * and the activated statements per group), and both finish by calling UpdateFilter. UpdateFilter
 * clears FilterDataType and rebuilds it from that state, so FilterDataType always reflects the
 * latest call.
 */
using System.Collections.Generic;
using System.Linq;
using DrareRio.Entities;
using DrareRio.Properties;
using ExpressionBuilder.Common;
using ExpressionBuilder.Generics;
using ExpressionBuilder.Operations;
using Seal.Logging;

namespace DrareRio.Manager
{
    using Resources = DrareRio.Properties.Resources;

    /// <summary>
    /// Object that keeps filters for <see cref="DeviceEntity"/>
    /// </summary>
    public class DevicesFilterManager
    {
        /// <summary>
        /// Created on first access of Instance and shared from then on; the public constructor
        /// still allows separate managers with their own state.
        /// </summary>
        private static DevicesFilterManager _instance;
        /// <summary>
        /// Stays null until Search is called; while it is null, UpdateFilter adds no text group.
        /// </summary>
        private string _searchText;

        /// <summary>
        /// Instance of <see cref="DevicesFilterManager"/>
        /// </summary>
        public static DevicesFilterManager Instance => _instance ?? (_instance = new DevicesFilterManager());

        //List of all available filters
        private Dictionary<string, FilterStatement<DeviceEntity>> _deviceFilterList;
        /// <summary>
        /// Keys are localized display texts; values match the "Status" property against fixed
        /// lowercase strings.
        /// </summary>
        private Dictionary<string, FilterStatement<DeviceEntity>> _stateFilterList;
        private Dictionary<string, FilterStatement<DeviceEntity>> _batteryFilterList;
        private Dictionary<string, FilterStatement<DeviceEntity>> _accessModeFilterList;

        /// <summary>
        /// Maps a group name to the statements currently active in it; a group's entry is removed
        /// once its last statement is deactivated.
        /// </summary>
        private Dictionary<string, List<FilterStatement<DeviceEntity>>> _listOfActivatedFilters;

        /// <summary>
        /// Constructor initializes <see cref="FilterDataType"/> containing all building filter statements.
        /// Creates a list of filters of type <see cref="FilterStatement{T}"/>.
        /// </summary>
        public DevicesFilterManager()
        {
            // The same Filter instance is kept for the manager's lifetime and only cleared and
            // refilled, so callers may hold on to it.
            FilterDataType = new Filter<DeviceEntity>();

            //List of filters
            _deviceFilterList = new Dictionary<string, FilterStatement<DeviceEntity>>
            {
                { "ENiQ ACM V1", new FilterStatement<DeviceEntity> { PropertyId = "Type", Operation = Operation.EqualTo, Value = DeviceEntity.Devicetype.ACM } },
                { "ENiQ ACM V2", new FilterStatement<DeviceEntity> { PropertyId = "Type", Operation = Operation.EqualTo, Value = DeviceEntity.Devicetype.ACMV2 } },
                { "ENiQ RFNM V1", new FilterStatement<DeviceEntity> { PropertyId = "Type", Operation = Operation.EqualTo, Value = DeviceEntity.Devicetype.RFNM } },
                { "ENiQ RFNM V2", new FilterStatement<DeviceEntity> { PropertyId = "Type", Operation = Operation.EqualTo, Value = DeviceEntity.Devicetype.RFNMV2 } },
                { "ENiQ Pro V1", new FilterStatement<DeviceEntity> { PropertyId = "Type", Operation = Operation.EqualTo, Value = DeviceEntity.Devicetype.CYLINDER } },
                { "ENiQ Pro V2", new FilterStatement<DeviceEntity> { PropertyId = "Type", Operation = Operation.EqualTo, Value = DeviceEntity.Devicetype.PROV2} },
                { "ENiQ Guardian", new FilterStatement<DeviceEntity> { PropertyId = "Type", Operation = Operation.EqualTo, Value = DeviceEntity.Devicetype.GUARDIAN } },
                { "ENiQ Guard", new FilterStatement<DeviceEntity> { PropertyId = "Type", Operation = Operation.EqualTo, Value = DeviceEntity.Devicetype.GUARD } },
                { "ENiQ LoQ", new FilterStatement<DeviceEntity> { PropertyId = "Type", Operation = Operation.EqualTo, Value = DeviceEntity.Devicetype.LOQ } },
            };

            _stateFilterList = new Dictionary<string, FilterStatement<DeviceEntity>>
            {
                { Resources.FilterNew, new FilterStatement<DeviceEntity> { PropertyId = "Status", Operation = Operation.EqualTo, Value = "new" } },
                { Resources.FilterCoupling, new FilterStatement<DeviceEntity> { PropertyId = "Status", Operation = Operation.EqualTo, Value = "coupling" } },
                { Resources.FilterDecoupling, new FilterStatement<DeviceEntity> { PropertyId = "Status", Operation = Operation.EqualTo, Value = "decoupling" } },
                { Resources.FilterMissing, new FilterStatement<DeviceEntity> { PropertyId = "Status", Operation = Operation.EqualTo, Value = "missing" } },
                { Resources.FilterOutOfSync, new FilterStatement<DeviceEntity> { PropertyId = "Status", Operation = Operation.EqualTo, Value = "out-of-sync" } },
                { Resources.FilterSyncing, new FilterStatement<DeviceEntity> { PropertyId = "Status", Operation = Operation.EqualTo, Value = "syncing" } },
                { Resources.FilterSynced, new FilterStatement<DeviceEntity> { PropertyId = "Status", Operation = Operation.EqualTo, Value = "synced" } },
            };


            _batteryFilterList = new Dictionary<string, FilterStatement<DeviceEntity>>
            {
                { Resources.Dead, new FilterStatement<DeviceEntity> { PropertyId = "Battery", Operation = Operation.EqualTo, Value = "dead" } },
                { Resources.Low, new FilterStatement<DeviceEntity> { PropertyId = "Battery", Operation = Operation.EqualTo, Value = "low" } },
                { Resources.Medium, new FilterStatement<DeviceEntity> { PropertyId = "Battery", Operation = Operation.EqualTo, Value = "medium" } },
                { Resources.High, new FilterStatement<DeviceEntity> { PropertyId = "Battery", Operation = Operation.EqualTo, Value = "high" } },
            };

            _accessModeFilterList = new Dictionary<string, FilterStatement<DeviceEntity>>
            {
                { Resources.Normal, new FilterStatement<DeviceEntity> { PropertyId = "AccessMode", Operation = Operation.EqualTo, Value = "Normal" } },
                { Resources.PermanentlyOpen, new FilterStatement<DeviceEntity> { PropertyId = "AccessMode", Operation = Operation.EqualTo, Value = "PermanentOpening" } },
                { Resources.PermanentlyClosed, new FilterStatement<DeviceEntity> { PropertyId = "AccessMode", Operation = Operation.EqualTo, Value = "PermanentClosing" } },
            };


            // Groups the four dictionaries under localized category names; the statements handed
            // to ActivateOrDeactivateFilter are expected to be these same objects.
            ListOfFilters = new Dictionary<string, Dictionary<string, FilterStatement<DeviceEntity>>>
            {
                { Resources.Device, _deviceFilterList},
                { Resources.State, _stateFilterList},
                { Resources.Battery, _batteryFilterList},
                { Resources.AccessMode, _accessModeFilterList},
            };

            // Starts empty, so no option filter applies until one is activated.
            _listOfActivatedFilters = new Dictionary<string, List<FilterStatement<DeviceEntity>>>();
        }

        public Dictionary<string, Dictionary<string, FilterStatement<DeviceEntity>>> ListOfFilters { get; }

        /// <summary>
        /// Object containing all building filter statements for Device data grid.
        /// Can be used in <see cref="IDataBaseContext.Filter{TEntity}"/> to filter the results.
        /// <example>var devicesFiltered = db.Filter(DevicesFilterManager.Instance.FilterDataType)</example>.
        /// </summary>
        /// <seealso cref="FilterDataType"/>
        public Filter<DeviceEntity> FilterDataType { get; private set; }

        /// <summary>
        /// Method builds the filter statement
        /// </summary>
        /// <param name="searchText">Pattern that has to be sought in all listed searchable items</param>
        public void Search(string searchText)
        {
            // The pattern is logged as given, including when it is null or empty.
            Logger.Info($"Device search with pattern [{searchText}]");
            // Storing the text lets UpdateFilter rebuild the search part again when option filters
            // change later.
            _searchText = searchText;
            UpdateFilter();
        }

        /// <summary>
        /// Activate or deactive a filter of <see cref="DeviceEntity"/>
        /// </summary>
        /// <param name="groupName"></param>
        /// <param name="name">Value of the filter, must be the same as set in the dictionary</param>
        /// <param name="filter">Where to be filtered in</param>
        /// <param name="isActivate">Set filter on activation?</param>
        public void ActivateOrDeactivateFilter(string groupName,string name,FilterStatement<DeviceEntity> filter,bool isActivate)
        {
            // Creates the group's list on first use, also when the call deactivates.
            if (!_listOfActivatedFilters.ContainsKey(groupName))
            {
                _listOfActivatedFilters[groupName] = new List<FilterStatement<DeviceEntity>>();
            }

            // The Contains check keeps a statement from being added twice when the same option is
            // activated again.
            if (isActivate && !_listOfActivatedFilters[groupName].Contains(filter))
            {
                Logger.Info($"Filter [{groupName}].[{name}]: activated");
                _listOfActivatedFilters[groupName].Add(filter);
            }
            else if (!isActivate && _listOfActivatedFilters[groupName].Contains(filter))
            {
                // Deactivating a statement that is not in the list falls through both branches and
                // changes nothing before the rebuild.
                Logger.Info($"Filter [{groupName}].[{name}]: deactivated");
                _listOfActivatedFilters[groupName].Remove(filter);
                // Dropping the empty group keeps the count check in UpdateFilter from opening a
                // group when nothing is active.
                if (_listOfActivatedFilters[groupName].Count == 0)
                    _listOfActivatedFilters.Remove(groupName);
            }
            // Rebuilds on every call, even when nothing changed.
            UpdateFilter();
        }

        /// <summary>
        /// Updates the Filter with new informations
        /// </summary>
        public void UpdateFilter()
        {
            // Clearing first makes the rebuild start from nothing instead of adding to earlier
            // statements.
            FilterDataType.Clear();

            if (_searchText != null)
            {
                FilterDataType.StartGroup();
                // Matches rows whose Id or Name contains the text.
                FilterDataType.By("Id", Operation.Contains, _searchText).Or.By("Name", Operation.Contains, _searchText);
            }

            // A second group is opened only when at least one group exists in the activated list.
            if (_listOfActivatedFilters.Count != 0)
            {
                FilterDataType.StartGroup();
                //Go through all filters and activate them
            }
            // Groups are visited in the dictionary's enumeration order, which decides the order of
            // the statements in the chain.
            foreach (var activeFilters in _listOfActivatedFilters.Values)
            {
                if(activeFilters.Count > 0)
                {
                    // Inside one group every statement but the last is followed by Or, so options
                    // of the same category are alternatives.
                    for (var i = 0; i < activeFilters.Count(); i++)
                    {
                        if (i < activeFilters.Count() - 1)
                        {
                            FilterDataType.By(activeFilters.ElementAt(i).PropertyId, activeFilters.ElementAt(i).Operation, activeFilters.ElementAt(i).Value, null, Connector.Or);
                        }
                        else
                        {
                            // The last statement of a group passes no connector, so it takes the
                            // method's default and links to the next group's first statement or
                            // ends the chain. Example: State {new, synced} and Battery {low} give
                            // Status == "new" Or Status == "synced", then the default connector,
                            // then Battery == "low".
                            FilterDataType.By(activeFilters.ElementAt(i).PropertyId, activeFilters.ElementAt(i).Operation, activeFilters.ElementAt(i).Value);
                        }
                    }
                }
            }
        }
    }
}
