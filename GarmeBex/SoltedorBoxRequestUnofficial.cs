/*
 * Implements ISoltedorBoxConnection by pairing an EndPoint, which builds each resource URL from
 * the host, with a DataProtocol that sends the requests. Each Get, Set or Del method asks the
 * endpoint for a URL and passes it with the stored credentials to the protocol. The read-only
 * flag, the timeout and the progress event live on the protocol, so they apply to every later call
 * on this connection.
 */
using GarmeBex;
using GarmeBex.Entities;
using GarmeBex.Entities.SystemEntities;
using GarmeBex.Interface;
using GarmeBex.Net;
using EndPoint = GarmeBex.Net.EndPoint;
using System;
using System.Net;

namespace GarmeBex
{
    public class SoltedorBoxRequestUnofficial : ISoltedorBoxConnection
    {
        EndPoint _EndPoint;
        ICredentials _Credentials;
        /// <summary>
        /// One protocol instance is used for all requests, so its settings are shared across them.
        /// </summary>
        DataProtocol _Protocol;

        /// <summary>
        /// The timeout starts at 0 and is passed to the protocol unchanged; DataProtocol decides
        /// what 0 means.
        /// </summary>
        public SoltedorBoxRequestUnofficial(bool noSsl, string host, ICredentials credentials)
        {
            _EndPoint = new EndPoint(noSsl, host);
            _Credentials = credentials;
            _Protocol = new DataProtocol();
            IsReadOnly = false;
            ResponseTimeout = 00;
        }

        /// <summary>
        /// Defaults noSsl to false.
        /// </summary>
        public SoltedorBoxRequestUnofficial(string host, ICredentials credentials) : this(false, host, credentials) { }

        public string Host { get { return _EndPoint.Host; } }

        public bool IsReadOnly { get { return _Protocol.IsReadOnly; } set { _Protocol.IsReadOnly = value; } }
        
        public int ResponseTimeout { get { return _Protocol.ResponseTimeout; } set { _Protocol.ResponseTimeout = value; } }
        
        /// <summary>
        /// Handlers go straight onto the protocol's event, so removing one needs the same delegate.
        /// </summary>
        public event EventHandler<RequestProgressEventArgs> Progress { add { _Protocol.Progress += value; } remove { _Protocol.Progress -= value; } }



        public SoltedorBoxNetwork GetSoltedorBoxNetwork()
        {
            return _Protocol.GetOrDefault<SoltedorBoxNetwork>(_EndPoint.GetUrlToSoltedorBoxNetwork(), _Credentials);
        }

        public Result SetSoltedorBoxNetwork(SoltedorBoxNetwork network)
        {
            // The final boolean is true here and for the special card, but false for NTP, device
            // network and log configuration; DataProtocol interprets it.
            return _Protocol.Set<SoltedorBoxNetwork, Result>(_EndPoint.GetUrlToSoltedorBoxNetwork(), _Credentials, network, true);
        }

        public SoltedorBoxNTP GetSoltedorBoxNTP()
        {
            return _Protocol.GetOrDefault<SoltedorBoxNTP>(_EndPoint.GetUrlToSoltedorBoxNTP(), _Credentials);
        }

        public Result SetSoltedorBoxNTP(SoltedorBoxNTP ntp)
        {
            return _Protocol.Set<SoltedorBoxNTP, Result>(_EndPoint.GetUrlToSoltedorBoxNTP(), _Credentials, ntp, false);
        }

        public DeviceNetwork GetDeviceNetworkConfiguration(string deviceId)
        {
            // A 404 gives null from GetOrDefault, which is returned as it is.
            var result = _Protocol.GetOrDefault<DeviceNetwork>(_EndPoint.GetUrlToDeviceNetwork(deviceId), _Credentials);
            // The Id is filled from the argument because SetDeviceNetworkConfiguration builds its
            // URL from deviceNetwork.Id.
            if (result != null) result.Id = deviceId;
            return result;
        }

        public Result SetDeviceNetworkConfiguration(DeviceNetwork deviceNetwork)
        {
            // Checked first because the URL below reads deviceNetwork.Id.
            if (deviceNetwork == null)
            {
                throw new ArgumentNullException("deviceNetwork");
            }
            return _Protocol.Set<DeviceNetwork, Result>(_EndPoint.GetUrlToDeviceNetwork(deviceNetwork.Id), _Credentials, deviceNetwork, false);
        }

        public SpecialCard GetSpecialCard()
        {
            return _Protocol.GetOrDefault<SpecialCard>(_EndPoint.GetUrlToSpecialCard(), _Credentials);
        }

        public Result SetSpecialCard(SpecialCard specialcard)
        {
            return _Protocol.Set<SpecialCard, Result>(_EndPoint.GetUrlToSpecialCard(), _Credentials, specialcard,true);
        }

        public Result DelSpecialCard()
        {
            // Delete targets the same URL as the special card Get and Set.
            return _Protocol.Del<Result>(_EndPoint.GetUrlToSpecialCard(), _Credentials);
        }

        public SystemStatus GetSystemStatus()
        {
            // This uses Get rather than GetOrDefault, as do the components-version and
            // log-configuration reads, so no null default is applied here.
            return _Protocol.Get<SystemStatus>(_EndPoint.GetUrlToSystemStatus(), _Credentials);
        }

        public SystemComponentVersion[] GetSystemComponentsVersion()
        {
            return _Protocol.Get<SystemComponentVersion[]>(_EndPoint.GetUrlToSystemComponentsVersion(), _Credentials);
        }

        public SoltedorBoxLogConfiguration GetSoltedorBoxLogConfiguration()
        {
            return _Protocol.Get<SoltedorBoxLogConfiguration>(_EndPoint.GetUrlToSoltedorBoxLogConfiguration(), _Credentials);
        }

        public Result SetSoltedorBoxLogConfiguration(SoltedorBoxLogConfiguration config)
        {
            return _Protocol.Set<SoltedorBoxLogConfiguration, Result>(_EndPoint.GetUrlToSoltedorBoxLogConfiguration(), _Credentials, config, false);
        }

        
    }
}
