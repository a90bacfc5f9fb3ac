/*
 * Thin static wrapper over SoltedorBoxRequest for door, device and configuration calls.
 * SetConnectionInfo stores one host and credential pair that every later call shares, and each
 * call builds a new request object from them, so it must come first. The two key-saving methods
 * read the whole configuration, change only the key fields and write it back.
 */
using GarmeBex;
using GarmeBex.Entities;
using System.Collections.Generic;
using System.Net;

namespace ImportExportOSS
{
    internal class ImportExportApiHelper
    {
        public enum ConnectionResult
        {
            UNKNOWN,
            SUCCESS,
            TIMEOUT,
            BAD_LOGIN
        }

        private static ICredentials _creds;
        private static string _host;

        #region External OSS Methods

        /// <summary>
        /// Replaces the shared values for all later calls from any caller, since both fields are
        /// static.
        /// </summary>
        public static void SetConnectionInfo(string host, ICredentials creds)
        {
            _host = host;
            _creds = creds;
        }

        public static Result SetOSSDoor(OSSDoor ossdoor)
        {
            SoltedorBoxRequest dr = new(_host, _creds);
            return dr.SetOSSDoor(ossdoor);
        }

        public static Result DeleteOssDoor(OSSDoor ossdoor)
        {
            SoltedorBoxRequest dr = new(_host, _creds);
            return dr.DelOSSDoor(ossdoor);
        }

        public static IEnumerable<OSSDoor> GetOSSDoors()
        {
            SoltedorBoxRequest dr = new(_host, _creds);
            // The client reads an empty list "[]" as null.
            return dr.GetOSSDoors() ?? new List<OSSDoor>();
        }

        public static Result SetDeviceOSSConfiguration(string deviceId, DeviceConfiguration config)
        {
            SoltedorBoxRequest dr = new(_host, _creds);
            return dr.SetDeviceConfiguration(deviceId, config);
        }

        /// <summary>
        /// Like GetOSSDoors, a null reply becomes an empty list so callers can enumerate without a
        /// check.
        /// </summary>
        public static IEnumerable<Device> GetDevices(bool withState, bool withStatus)
        {
            SoltedorBoxRequest dr = new(_host, _creds);
            return dr.GetDevices(null, withState, withStatus) ?? new List<Device>();
        }

        public static OSSConfiguration GetOSSConfiguration()
        {
            SoltedorBoxRequest dr = new(_host, _creds);
            return dr.GetOSSConfiguration();
        }

        /// <summary>
        /// Reading, changing one field and writing back keeps the other configuration fields as
        /// they were; a null configuration from the read makes the assignment throw.
        /// </summary>
        public static Result SaveHostPublicKey(string hostPublicKey)
        {
            SoltedorBoxRequest dr = new(_host, _creds);
            OSSConfiguration ossConfig = dr.GetOSSConfiguration();
            ossConfig.HostPublicKey = hostPublicKey;
            return dr.SetOSSConfiguration(ossConfig);
        }

        public static Result SaveConfiguratoinToolKeys(string publicKey, string privateKey)
        {
            SoltedorBoxRequest dr = new(_host, _creds);
            OSSConfiguration ossConfig = dr.GetOSSConfiguration();
            ossConfig.PublicKey = publicKey;
            ossConfig.PrivateKey = privateKey;
            return dr.SetOSSConfiguration(ossConfig);
        }

        #endregion
    }
}
