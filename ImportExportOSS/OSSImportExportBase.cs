/*
 * Shared import/export logic between an external door configuration source and the bridge, reached
 * through ImportExportApiHelper. Derived classes supply the loading and saving of configurations
 * and results, and set Mode, which picks the XML or web-service entity types. Import loads
 * operations, validates them with CheckConfigXML, and applies each remaining one to the bridge,
 * optionally pointing a coupled device at the door; GenerateFinalMsgImport then summarises them.
 * SaveImportResult later turns the same operations into per-door results. ExportFullConfiguration
 * builds sites, door groups and doors from the bridge's doors, and CheckSystemConfiguration
 * compares a loaded full configuration with those doors.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Serialization;
using GarmeBex.Entities;
using ImportExportOSS.Entities;
using Seal.Logging;

namespace ImportExportOSS
{
    public abstract class OSSImportExportBase : IOSSImportExport
    {
        private string _bridgeHostname;
        private ICredentials _bridgeCredentials;

        //Load from source
        public abstract IConfiguration LoadConfiguration();
        /// <summary>
        /// The loaders may throw: Import and CheckSystemConfiguration report the exception message,
        /// and a null return makes them return null.
        /// </summary>
        public abstract IFullConfiguration LoadFullConfiguration();

        //Save result
        public abstract bool? SaveConfigurationResult(IResult result);

        //Save config
        public abstract bool SaveFullConfiguration(IFullConfiguration config);

        /// <summary>
        /// The connection info is handed to ImportExportApiHelper here, before any member below
        /// calls the helper.
        /// </summary>
        public OSSImportExportBase(string bridgeHostname, ICredentials bridgeCredentials)
        {
            _bridgeHostname = bridgeHostname;
            _bridgeCredentials = bridgeCredentials;

            ImportExportApiHelper.SetConnectionInfo(_bridgeHostname, _bridgeCredentials);
        }

        /// <summary>
        /// Set by derived classes. ExportFullConfiguration and SaveImportResult branch on it to
        /// choose the XML or web-service entity types and the shape of each DoorResult.
        /// </summary>
        public OSSMode Mode { get; protected set; }

        /// <summary>
        /// Returns a non-empty message only when a Configuration lacks its name, timestamp or
        /// version, and then checks no operation. Otherwise it marks each operation SUCCESS or
        /// ERROR in place and returns an empty string, so per-door problems never fail the whole
        /// import; Import later skips operations left in ERROR.
        /// </summary>
        private string CheckConfigXML(IConfiguration config)
        {
            if(config is Configuration)
            {
                if (String.IsNullOrEmpty(config.ConfigName))
                    return "<ConfigName> Not implemented";

                if (config.Timestamp == default(DateTime))
                    return "<Timestamp> Not implemented";

                if (String.IsNullOrEmpty(config.Version))
                    return "<Version> Not implemented";
            }

            // Each operation is first reset to SUCCESS, then the first failing check sets ERROR
            // with its message and moves on, so an operation carries at most one message from
            // here.
            foreach(var operation in config.Operations)
            {
                operation.Status = DoorOperation.DoorOperationResult.SUCCESS;
                if(operation.Door == null)
                {
                    operation.Status = DoorOperation.DoorOperationResult.ERROR;
                    operation.GeneralMsgToDisplay = "<Door> Not implemented";
                    continue;
                }

                if (operation.Door.Id.Equals(null))
                {
                    operation.Status = DoorOperation.DoorOperationResult.ERROR;
                    operation.GeneralMsgToDisplay = "<Id> Not implemented";
                    continue;
                }

                if (operation.Door.SiteId.Equals(null))
                {
                    operation.Status = DoorOperation.DoorOperationResult.ERROR;
                    operation.GeneralMsgToDisplay = "<SiteId> Not implemented";
                    continue;
                }

                // Manufacturer data is optional, but when present it must carry both an id and a
                // name.
                if (operation.Door.ManufacturerData != null)
                {
                    if (!operation.Door.ManufacturerData.ManufacturerId.HasValue)
                    {
                        operation.Status = DoorOperation.DoorOperationResult.ERROR;
                        operation.GeneralMsgToDisplay = "<ManufacturerId> Not implemented";
                        continue;
                    }

                    if (String.IsNullOrEmpty(operation.Door.ManufacturerData.ManufacturerName))
                    {
                        operation.Status = DoorOperation.DoorOperationResult.ERROR;
                        operation.GeneralMsgToDisplay = "<ManufacturerName> Not implemented";
                        continue;
                    }
                }
            }

            return String.Empty;
        }

        /// <summary>
        /// Loads the full configuration and compares its sites, door groups and doors with the
        /// doors on the bridge, returning one line per problem. A load exception returns its
        /// message, a null configuration returns null, and when nothing differs the fixed valid
        /// message is returned.
        /// </summary>
        public string CheckSystemConfiguration()
        {
            // Runs before the try, so an exception from it is not turned into the returned
            // message.
            IEnumerable<OSSDoor> ossDoors = ImportExportApiHelper.GetOSSDoors();
            string errMsg = string.Empty;
            IFullConfiguration systemConfig;
            try
            {
                systemConfig = LoadFullConfiguration();
                if (systemConfig == null)
                {
                    return null;
                }
            }
            catch (Exception e)
            {
                return e.Message;
            }
            // Distinct site ids, plus door groups keyed as "site.group", collected from the bridge
            // doors; e.g. a door at site 3 in groups 7 and 8 adds 3, "3.7" and "3.8". Entries
            // matched by the configuration are removed below, so whatever is left counts as
            // missing. int.Parse throws on a non-numeric id.
            List<int> siteIds = new List<int>();
            Dictionary<string, int> doorGroupIds = new Dictionary<string, int>();
            foreach (var ossDoor in ossDoors)
            {
                int siteId = int.Parse(ossDoor.SiteId);
                if (siteIds.Contains(siteId) == false)
                    siteIds.Add(siteId);

                foreach (var doorGroupId in ossDoor.DoorGroups)
                {
                    int doortGoupId = int.Parse(doorGroupId);
                    if (doorGroupIds.ContainsKey(ossDoor.SiteId + "." + doorGroupId) == false)
                        doorGroupIds.Add(ossDoor.SiteId + "." + doorGroupId, doortGoupId);
                }
            }

            // A site with no id, or one not on the bridge, is reported as invalid. A matched id is
            // removed, so a site repeated in the configuration is reported as invalid the second
            // time.
            foreach (var initSiteId in systemConfig.Sites.Site)
            {
                if (initSiteId .Id == null || !siteIds.Contains(initSiteId.Id.Value))
                {
                    errMsg += "Invalid SiteId: " + initSiteId.Id + "\n";
                }
                else
                {
                    siteIds.Remove(initSiteId.Id.Value);
                }
            }
            if (siteIds.Count != 0)
                errMsg += "Missing " + siteIds.Count + " SiteId(s).\n";

            foreach (var initDoorGroup in systemConfig.DoorGroups.DoorGroup)
            {
                // A missing site or group id becomes -1, so e.g. a group at site 3 with no id
                // yields "3.-1" and is reported as invalid.
                string initSiteIdAndDoorId = initDoorGroup.SiteId.GetValueOrDefault(-1) + "." + initDoorGroup.Id.GetValueOrDefault(-1);
                if (doorGroupIds.ContainsKey(initSiteIdAndDoorId) == false)
                {
                    errMsg += "Invalid DoorGroup: " + initSiteIdAndDoorId + "\n";
                }
                else
                {
                    doorGroupIds.Remove(initSiteIdAndDoorId);
                }
            }
            if (doorGroupIds.Count != 0)
                errMsg += "Missing " + doorGroupIds.Count + " DoorGroups(s).\n";

            // Doors are only checked one way: a configuration door whose id matches no bridge
            // DoorId is invalid, but bridge doors absent from the configuration are not counted.
            // Only the door id is compared, not its site.
            foreach (var initDoor in systemConfig.Doors.Door)
            {
                if (ossDoors.Any(x => x.DoorId == initDoor.Id.ToString()) == false)
                {
                    errMsg += "Invalid door: " + initDoor.Id.ToString() + "\n";
                }
            }

            if (String.IsNullOrEmpty(errMsg))
            {
                errMsg = "The system configuration is valid.";
            }
            return errMsg;
        }


        /// <summary>
        /// Builds a full configuration from the bridge's doors and devices, hands it to
        /// SaveFullConfiguration and returns that result. Sites and door groups are derived from
        /// the doors rather than fetched separately.
        /// </summary>
        public bool ExportFullConfiguration()
        {
            IEnumerable<OSSDoor> ossDoors = ImportExportApiHelper.GetOSSDoors();
            IEnumerable<Device> devices = ImportExportApiHelper.GetDevices(true,true);
            IFullConfiguration fullConfig;
            if (Mode == OSSMode.XML)
            {
                fullConfig = new FullConfigurationXML();
            }
            else
            {
                fullConfig = new FullConfigurationWEBService();
            }
            fullConfig.ConfigName = "FullConfiguration";
            fullConfig.Timestamp = DateTime.Now;
            fullConfig.Version = "Version 2.0";


            
            // The containers are created empty first, so a bridge with no doors still saves empty
            // Sites, DoorGroups and Doors lists.
            fullConfig.Sites = new Sites();
            fullConfig.Sites.Site = new List<Site>();
            fullConfig.DoorGroups = new DoorGroups();
            fullConfig.DoorGroups.DoorGroup = new List<DoorGroup>();
            fullConfig.Doors = new Doors();
            fullConfig.Doors.Door = new List<Door>();

            // Same collection as in CheckSystemConfiguration: distinct site ids in first-seen
            // order, and door groups keyed by "site.group".
            List<int> siteIds = new List<int>();
            Dictionary<string, int> doorGroupIds = new Dictionary<string, int>();
            foreach (var ossDoor in ossDoors)
            {
                int siteId = int.Parse(ossDoor.SiteId);
                if (siteIds.Contains(siteId) == false)
                    siteIds.Add(siteId);

                foreach (var doorGroupId in ossDoor.DoorGroups)
                {
                    int doortGoupId = int.Parse(doorGroupId);
                    if (doorGroupIds.ContainsKey(ossDoor.SiteId + "." + doorGroupId) == false)
                        doorGroupIds.Add(ossDoor.SiteId + "." + doorGroupId, doortGoupId);
                }
            }

            foreach (var siteId in siteIds)
            {
                fullConfig.Sites.Site.Add(new Site
                {
                    Id = siteId,
                    Name = siteId.ToString(),
                });
            }
            // Each group's SiteId is recovered from the key prefix, e.g. "3.7" gives site 3 and id
            // 7; Name and Description are left empty.
            foreach (var doorGroupId in doorGroupIds)
            {
                fullConfig.DoorGroups.DoorGroup.Add(new DoorGroup
                {
                    Id = doorGroupId.Value,
                    Description = "",
                    Name = "",
                    SiteId = int.Parse(doorGroupId.Key.Split('.')[0])
                });
            }
            foreach (var ossDoor in ossDoors)
            {
                Door door;

                // Group ids and unlock times are parsed from the bridge's strings, so a
                // non-numeric value throws and ends the export without saving.
                GroupIds groupIds = new GroupIds { DoorGroupIds = new List<int>(ossDoor.DoorGroups?.Select(x => int.Parse(x))) };

                door = new Door
                {
                    Id = int.Parse(ossDoor.DoorId),
                    SiteId = int.Parse(ossDoor.SiteId),
                    Name = ossDoor.Name ?? String.Empty,
                    Description = ossDoor.Description ?? String.Empty,
                    DefaultUnlockTime = int.Parse(ossDoor.DefaultOpenDelay),
                    ExtendedUnlockTime = int.Parse(ossDoor.ExtendedOpenDelay),
                    Groups = groupIds
                };
                // Pairs the door with the device whose OSS config equals its OssId. More than one
                // such device makes SingleOrDefault throw, and none leaves ManufacturerData unset.
                GarmeBex.Entities.Device device = devices.SingleOrDefault(x => x.Configuration.OSSConfig == ossDoor.OssId);
                if (device != null) {
                    // ManufacturerId 10 is also the value Import requires before it links a door
                    // to a coupled device by Serial, which is filled here from the device id.
                    door.ManufacturerData = new ManufacturerData
                    {
                        ManufacturerId = 10,
                        ManufacturerName = "Example Lockworks",
                        ManufacturerProductName = device.Product,
                        ManufacturerProductData = device.Details.ProductionData.BodyNumber,
                        Serial = device.Id,
                        BatteryState = device.BatteryLevel
                    };
                }
                fullConfig.Doors.Door.Add(door);
            }
            return SaveFullConfiguration(fullConfig);
        }

        /// <summary>
        /// Loads operations and applies each valid one to the bridge, recording status and message
        /// on the operation itself. Returns null when the loader returns null, and Result false
        /// with a message when loading, header validation or an unexpected step fails. Otherwise it
        /// returns Result true with the per-operation summary and the configuration, which
        /// SaveImportResult needs.
        /// </summary>
        public ImportResult Import()
        {
            IConfiguration config;
            try
            {
                config = LoadConfiguration();
                if (config == null)
                {
                    return null;
                }
            }
            catch (Exception e)
            {
                return new ImportResult { Result = false, ResultMessage = e.Message };
            }
            try
            {
                ImportResult importResult = new ImportResult();
                // A non-empty result means a missing header field on a Configuration;
                // per-operation problems are only recorded on the operations.
                string checkXmlResult = CheckConfigXML(config);
                if (!String.IsNullOrEmpty(checkXmlResult))
                {
                    importResult.ResultMessage = string.Format("Invalid XML File : {0}", checkXmlResult);
                    return new ImportResult { Result = false, ResultMessage = checkXmlResult };
                }
                IEnumerable<OSSDoor> doors = ImportExportApiHelper.GetOSSDoors();
                // Ids of devices with IsRfnm false whose state is not new, coupling or decoupling;
                // only these can be linked to a door below.
                IEnumerable<string> coupledDevicesId = ImportExportApiHelper.GetDevices(true, false)
                    .Where(x => !x.IsRfnm && x?.State?.Status != "new" && x?.State?.Status != "coupling" && x?.State?.Status != "decoupling")
                    .Select(x => x.Id);


                // Existing bridge doors as "site.door" keys, e.g. site 3 door 12 gives "3.12". A
                // null door list leaves this empty, so every add passes this check and every
                // change or remove fails it.
                List<string> allOssDoors = new List<string>();
                if (doors != null)
                    allOssDoors = doors.Select(x => x.SiteId.ToString() + "." + x.DoorId.ToString()).ToList();

                // Operations already in ERROR from CheckConfigXML are skipped and keep their
                // message.
                foreach (var operation in config.Operations.Where(x => x.Status != DoorOperation.DoorOperationResult.ERROR))
                {
                    // Built the same way as the allOssDoors keys: an add must not match an
                    // existing door, and a change or remove must.
                    string ossConfig = operation.Door.SiteId.ToString() + "." + operation.Door.Id.ToString();
                    if (operation is DoorAdd && allOssDoors.Any(x => x.Equals(ossConfig)))
                    {
                        operation.Status = DoorOperation.DoorOperationResult.ERROR;
                        operation.GeneralMsgToDisplay = "Door already exist";
                        continue;
                    }

                    if ((operation is DoorChange || operation is DoorRemove) && !allOssDoors.Any(x => x.Equals(ossConfig)))
                    {
                        operation.Status = DoorOperation.DoorOperationResult.ERROR;
                        operation.GeneralMsgToDisplay = "Door doesn't exist";
                        continue;
                    }

                    // Unlock times missing from the operation are sent as 5 and 10.
                    OSSDoor ossDoorToSend = new OSSDoor
                    {
                        Name = operation.Door.Name,
                        DoorId = operation.Door.Id.ToString(),
                        Description = operation.Door.Description,
                        SiteId = operation.Door.SiteId.ToString(),
                        DoorGroups = operation.Door.DoorGroupsString?.ToList(),
                        DefaultOpenDelay = operation.Door.DefaultUnlockTime?.ToString() ?? "5",
                        ExtendedOpenDelay = operation.Door.ExtendedUnlockTime?.ToString() ?? "10"
                    };

                    GarmeBex.Entities.Result result;
                    bool releaseDevice;

                    // Add and change both go through SetOSSDoor. Remove deletes the door and later
                    // clears the device's OSS config instead of pointing it at the door.
                    if (operation is DoorAdd || operation is DoorChange) {
                        result = ImportExportApiHelper.SetOSSDoor(ossDoorToSend);
                        releaseDevice = false;
                    } else if(operation is DoorRemove) {
                        result = ImportExportApiHelper.DeleteOssDoor(ossDoorToSend);
                        releaseDevice = true;
                    } else {
                        operation.Status = DoorOperation.DoorOperationResult.ERROR;
                        operation.GeneralMsgToDisplay = $"Unknown operation: {operation.GetType().Name}";
                        continue;
                    }

                    // When the bridge call succeeds, the SUCCESS left by CheckConfigXML stands
                    // unless the door has manufacturer id 10 and a serial. In that case the serial
                    // must match a coupled device id, and the result of updating that device
                    // decides the status.
                    if (result.Success)
                    {
                        if (operation.Door.ManufacturerData?.ManufacturerId == 10)
                        {
                            if (String.IsNullOrEmpty(operation.Door.ManufacturerData?.Serial) == false)
                            {
                                string selectedDeviceId = coupledDevicesId.SingleOrDefault(x => x == operation.Door.ManufacturerData.Serial);
                                if (String.IsNullOrEmpty(selectedDeviceId) == false)
                                {
                                    try
                                    {
                                        // Only the OSS config is sent: the constructor's delays are
                                        // zeroed, so that they are left out and the device keeps its own.
                                        if (releaseDevice) {
                                            result = ImportExportApiHelper.SetDeviceOSSConfiguration(selectedDeviceId,
                                                new DeviceConfiguration { OSSConfig = "", OpenDelay = 0, TemporaryReleaseDelay = 0 });
                                        } else {
                                            result = ImportExportApiHelper.SetDeviceOSSConfiguration(selectedDeviceId,
                                                new DeviceConfiguration { OSSConfig = ossDoorToSend.SiteId + "." + ossDoorToSend.DoorId, OpenDelay = 0, TemporaryReleaseDelay = 0 });
                                        }
                                        if (result.Success)
                                        {
                                            operation.Status = DoorOperation.DoorOperationResult.SUCCESS;
                                        }
                                        else
                                        {
                                            operation.Status = DoorOperation.DoorOperationResult.ERROR;
                                            operation.GeneralMsgToDisplay = string.Format("Failed to set the oss config.");
                                        }
                                    }
                                    catch (Exception e)
                                    {
                                        operation.Status = DoorOperation.DoorOperationResult.ERROR;
                                        operation.GeneralMsgToDisplay = string.Format("Failed to set the oss config.");
                                    }
                                    // Once a device has been handled, this skips the no-match
                                    // error below, whether or not the update worked.
                                    continue;
                                }
                                // Reached only when a serial was given but is not among the
                                // coupled device ids.
                                operation.Status = DoorOperation.DoorOperationResult.ERROR;
                                operation.GeneralMsgToDisplay = string.Format("Serial [{0}] doesn't match any coupled device", operation.Door.ManufacturerData.Serial);
                            }
                        }
                    }
                    else
                    {
                        operation.Status = DoorOperation.DoorOperationResult.ERROR;
                        operation.GeneralMsgToDisplay = result.ErrorReason;
                    }
                }

                // Status and messages live on the operations, so both the summary and the saved
                // results read them back from config.
                importResult.ResultMessage = GenerateFinalMsgImport(config);
                importResult.Result = true;
                importResult.Config = config;
                return importResult;
            }
            catch (Exception e)
            {
                // Any exception after loading, including one from the bridge helpers, becomes
                // Result false carrying the full exception text.
                Logger.Error("Exception : {0}", e);
                return new ImportResult { Result = false, ResultMessage = "Exception while parsing file: " + e?.ToString() };
            }
        }

        /// <summary>
        /// One line per operation, each starting with CRLF: type name, "site.door", status padded
        /// to 8 characters, then the message. For example, ERROR becomes "ERROR" plus three spaces;
        /// a null Door prints "DoorId: .".
        /// </summary>
        private string GenerateFinalMsgImport(IConfiguration config)
        {
            string logFile = string.Empty;
            foreach (DoorOperation operation in config.Operations)
            {
                logFile += string.Format("\r\n[{0}]:\tDoorId: {1}.{2}\t{3} \t{4}",
                    operation.GetType().Name,
                    operation.Door?.SiteId,
                    operation.Door?.Id,
                    operation.Status.ToString().PadRight(8, ' '),
                    operation.GeneralMsgToDisplay);
            }
            return logFile;
        }

        /// <summary>
        /// Builds one DoorResult per operation of importResult.Config, so it needs a result from a
        /// successful Import, because Config is unset on the failure results. Successful operations
        /// carry their door. Failed ones carry the door with Processed "false" in web-service mode,
        /// or otherwise an Error with code 1 and the operation's message. The saver's return value
        /// is passed through.
        /// </summary>
        public bool? SaveImportResult(ImportResult importResult)
        {
            IResult ActionResults;
            if (Mode == OSSMode.XML)
            {
                ActionResults = new ConfigurationResult();
            }
            else
            {
                ActionResults = new ActionResults();
            }

            ActionResults.Timestamp = DateTime.UtcNow;
            ActionResults.Version = "Version 2.0";
            ActionResults.DoorResult = new List<DoorResult>();

            foreach (DoorOperation operation in importResult.Config.Operations)
            {
                DoorResult dResult = new DoorResult();
                dResult.TransferTimestamp = DateTime.Now;
                dResult.ActionId = operation.ActionId;

                if (operation.Status == DoorOperation.DoorOperationResult.SUCCESS)
                {
                    dResult.Door = operation.Door;

                    if (Mode == OSSMode.WEBSERVICE)
                    {
                        dResult.Processed = "true";
                    }

                }
                else
                {
                    if (Mode == OSSMode.WEBSERVICE)
                    {
                        dResult.Door = operation.Door;
                        dResult.Processed = "false";
                    }
                    else
                    {
                        dResult.Error = new Error { DoorId = operation.Door?.Id, SiteId = operation.Door?.SiteId, ErrorCode = 1, Message = operation.GeneralMsgToDisplay };
                    }
                }


                ActionResults.DoorResult.Add(dResult);
            }
            return SaveConfigurationResult(ActionResults);
        }
    }
}
