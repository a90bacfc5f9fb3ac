using GarmeBex.Entities;
using Prism.Commands;
using System.Windows;
using System.Windows.Input;

namespace DrareRio.ViewModel
{
    /// <summary>
    /// Network settings of the box: read when the panel loads, sent back by Submit. The box keeps
    /// the values that the panel does not show (Inet, DhcpRange) as it sent them.
    /// </summary>
    public class NetworkViewModel : Screen
    {
        private const string STATIC = "static";
        private const string DHCP = "dhcp";

        private SoltedorBoxNetwork _network = new SoltedorBoxNetwork();

        public NetworkViewModel()
        {
            WindowLoadedCommand = new DelegateCommand(OnWindowLoaded);
        }

        public ICommand WindowLoadedCommand { get; }

        /// <summary>
        /// The box's HTTPS key and certificate, set in the same panel.
        /// </summary>
        public ConfigureKeysViewModel ConfigureKeys { get; } = new ConfigureKeysViewModel();

        public string Hostname { get; set; }
        public string Address { get; set; }
        public string Netmask { get; set; }
        public string Gateway { get; set; }
        public string DnsServer1 { get; set; }
        public string DnsServer2 { get; set; }
        public string DnsServer3 { get; set; }

        /// <summary>
        /// The two radio buttons of the mode; Static_Check alone decides what Submit sends.
        /// </summary>
        public bool Static_Check { get; set; }
        public bool DHCPClient_Check
        {
            get => !Static_Check;
            set => Static_Check = !value;
        }

        public bool IsLoading { get; private set; }

        public void OnWindowLoaded()
        {
            IsLoading = true;
            NotifyOfPropertyChange(nameof(IsLoading));
            GarmeBexHelper.GetSoltedorBoxNetworkConfiguration(DisplayNetwork);
            ConfigureKeys.Load();
        }

        /// <summary>
        /// A null answer (no box or no setting) leaves the fields as they are.
        /// </summary>
        void DisplayNetwork(SoltedorBoxNetwork network)
        {
            IsLoading = false;
            if (network != null)
            {
                _network = network;
                Hostname = network.Hostname;
                Address = network.Address;
                Netmask = network.Netmask;
                Gateway = network.Gateway;
                DnsServer1 = network.DnsServer1;
                DnsServer2 = network.DnsServer2;
                DnsServer3 = network.DnsServer3;
                Static_Check = network.Mode == STATIC;
            }
            NotifyOfPropertyChange(string.Empty);
        }

        public void Submit()
        {
            _network.Hostname = Hostname;
            _network.Address = Address;
            _network.Netmask = Netmask;
            _network.Gateway = Gateway;
            _network.DnsServer1 = DnsServer1;
            _network.DnsServer2 = DnsServer2;
            _network.DnsServer3 = DnsServer3;
            _network.Mode = Static_Check ? STATIC : DHCP;

            IsLoading = true;
            NotifyOfPropertyChange(nameof(IsLoading));
            GarmeBexHelper.SetSoltedorBoxNetworkConfiguration(_network, GetResultSetNetwork);
        }

        void GetResultSetNetwork(Result result)
        {
            IsLoading = false;
            NotifyOfPropertyChange(nameof(IsLoading));
            if (result == null)
            {
                MessageBox.Show(Properties.Resources.Error);
            }
            else if (result.Success)
            {
                MessageBox.Show(Properties.Resources.Success);
            }
            else
            {
                MessageBox.Show(string.Format(Properties.Resources.ErrorWithMessage, result.ErrorReason));
            }
        }
    }
}
