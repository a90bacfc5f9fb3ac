/*
 * Loads the offline card standard configuration through GarmeBexHelper when the window-loaded
 * command runs, and splits the stored public key XML into modulus and exponent strings for
 * display. Modify and Back switch two visibility properties between a display panel and an edit
 * panel, and Back also clears the typed keys. Submit builds an OSSConfiguration from the edited
 * fields, sets IsLoading, and hands SetOSSConfigResult to the helper as its callback.
 * GenerateNewKeys and RemoveHostKey send partial configurations that carry only the DESFire
 * settings plus key fields, and they report back through SetKeysResult. Both result callbacks
 * request the configuration again on success, so the shown values follow what was stored.
 */
using GarmeBex.Entities;
using Prism.Commands;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Security.Cryptography;
using System.Windows;
using System.Windows.Input;
using System.Xml.Linq;
using Caliburn.Micro;
using DrareRio.Properties;
using Action = System.Action;


namespace DrareRio.ViewModel
{
    using Resources = DrareRio.Properties.Resources;

    /// <summary>
    /// View model for the offline card standard settings. It loads the configuration, edits the
    /// application and key, and sends key pair generation or host key removal through
    /// GarmeBexHelper with result callbacks.
    /// </summary>
    public class OSSConfigurationViewModel : Screen
    {
        #region [Private Members]

        /// <summary>
        /// Created in the constructor and bound by the view; running it triggers the first
        /// configuration load.
        /// </summary>
        private ICommand _windowLoadedCommand;

        /// <summary>
        /// Filled from Desfire.Aid on load, and sent unchanged by Submit, GenerateNewKeys and
        /// RemoveHostKey.
        /// </summary>
        private string _aid;

        /// <summary>
        /// Typed by the user and never loaded from the configuration; every request turns an empty
        /// value into a null Key, and Back clears it.
        /// </summary>
        private string _desfireKey;

        /// <summary>
        /// Filled from MifareClassic.StartBlock on load, and sent only by Submit.
        /// </summary>
        private string _startBlock;

        private string _mifareKey;

        /// <summary>
        /// Meant to hold an entry of MifareKeyTypeList; Back resets it to empty, which Submit then
        /// sends as null.
        /// </summary>
        private string _mifareKeyType;

        private List<string> _mifareKeyTypeList;

        /// <summary>
        /// Kept opposite to _modifyConfiguration_Visibility by the constructor, Modify and Back, so
        /// only one panel shows at a time.
        /// </summary>
        private Visibility _displayConfiguration_Visibility;

        private Visibility _modifyConfiguration_Visibility;

        /// <summary>
        /// Text of the Modulus element of the stored public key XML, or empty when no public key is
        /// stored.
        /// </summary>
        private string _publicKeyModulus;

        private string _publicKeyExponent;

        /// <summary>
        /// Same as the public key pair, but taken from the stored host public key.
        /// </summary>
        private string _hostPublicKeyModulus;

        private string _hostPublicKeyExponent;

        /// <summary>
        /// True only from Submit until SetOSSConfigResult runs; the key-generation and host-key
        /// calls leave it untouched.
        /// </summary>
        private bool _isLoading;
        #endregion


        public OSSConfigurationViewModel()
        {
            // The two key type choices offered to the view for MifareKeyType.
            MifareKeyTypeList = new List<string> { "A", "B" };
            // Starts in display mode; Modify is the only way into the edit panel.
            ModifyConfiguration_Visibility = Visibility.Hidden;
            DisplayConfiguration_Visibility = Visibility.Visible;
            // Prism DelegateCommand with no CanExecute check, so the command can always run.
            WindowLoadedCommand = new DelegateCommand(OnWindowLoaded);
            IsLoading = false;
        }


        #region [Public Properties]

        public ICommand WindowLoadedCommand
        {
            get => _windowLoadedCommand;
            private set
            {
                // Reference or Equals comparison, so assigning the same command instance raises no
                // PropertyChanged.
                if (Equals(_windowLoadedCommand, value))
                {
                    return;
                }

                _windowLoadedCommand = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowLoadedCommand)));
            }
        }

        public string AID
        {
            get => _aid;
            set
            {
                // Ordinal comparison, so null to null raises nothing, while null to empty counts
                // as a change and notifies; the string setters below follow the same rule.
                if (string.Equals(_aid, value, StringComparison.Ordinal))
                {
                    return;
                }

                _aid = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(AID)));
            }
        }

        public string DesfireKey
        {
            get => _desfireKey;
            set
            {
                if (string.Equals(_desfireKey, value, StringComparison.Ordinal))
                {
                    return;
                }

                _desfireKey = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DesfireKey)));
            }
        }

        public string StartBlock
        {
            get => _startBlock;
            set
            {
                if (string.Equals(_startBlock, value, StringComparison.Ordinal))
                {
                    return;
                }

                _startBlock = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(StartBlock)));
            }
        }

        public string MifareKey
        {
            get => _mifareKey;
            set
            {
                if (string.Equals(_mifareKey, value, StringComparison.Ordinal))
                {
                    return;
                }

                _mifareKey = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(MifareKey)));
            }
        }

        public string MifareKeyType
        {
            get => _mifareKeyType;
            set
            {
                if (string.Equals(_mifareKeyType, value, StringComparison.Ordinal))
                {
                    return;
                }

                _mifareKeyType = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(MifareKeyType)));
            }
        }

        public List<string> MifareKeyTypeList
        {
            get => _mifareKeyTypeList;
            private set
            {
                // Compares through the getter against the backing field, so reassigning the same
                // list instance is ignored.
                if (Equals(MifareKeyTypeList, value))
                {
                    return;
                }

                _mifareKeyTypeList = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(MifareKeyTypeList)));
            }
        }

        public Visibility DisplayConfiguration_Visibility
        {
            get => _displayConfiguration_Visibility;
            set
            {
                // Visibility is an enum, so plain equality is enough to skip redundant
                // notifications.
                if (_displayConfiguration_Visibility == value)
                {
                    return;
                }

                _displayConfiguration_Visibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(DisplayConfiguration_Visibility)));
            }
        }

        public Visibility ModifyConfiguration_Visibility
        {
            get => _modifyConfiguration_Visibility;
            set
            {
                if (_modifyConfiguration_Visibility == value)
                {
                    return;
                }

                _modifyConfiguration_Visibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ModifyConfiguration_Visibility)));
            }
        }

        public string PublicKeyModulus
        {
            get => _publicKeyModulus;
            set
            {
                if (string.Equals(_publicKeyModulus, value, StringComparison.Ordinal))
                {
                    return;
                }

                _publicKeyModulus = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(PublicKeyModulus)));
            }
        }

        public string PublicKeyExponent
        {
            get => _publicKeyExponent;
            set
            {
                if (string.Equals(_publicKeyExponent, value, StringComparison.Ordinal))
                {
                    return;
                }

                _publicKeyExponent = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(PublicKeyExponent)));
            }
        }

        public string HostPublicKeyModulus
        {
            get => _hostPublicKeyModulus;
            set
            {
                if (string.Equals(_hostPublicKeyModulus, value, StringComparison.Ordinal))
                {
                    return;
                }

                _hostPublicKeyModulus = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(HostPublicKeyModulus)));
            }
        }

        public string HostPublicKeyExponent
        {
            get => _hostPublicKeyExponent;
            set
            {
                if (string.Equals(_hostPublicKeyExponent, value, StringComparison.Ordinal))
                {
                    return;
                }

                _hostPublicKeyExponent = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(HostPublicKeyExponent)));
            }
        }

        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                if (_isLoading == value)
                {
                    return;
                }

                _isLoading = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsLoading)));
            }
        }
        #endregion



        #region [Public Methods]

        /// <summary>
        /// Passes GetOSSConfiguration as the callback; each time the helper invokes it, the bound
        /// properties are refreshed.
        /// </summary>
        public void OnWindowLoaded()
        {
            GarmeBexHelper.GetOSSConfiguration(GetOSSConfiguration);
        }

        /// <summary>
        /// A null configuration leaves every property as it was; a missing Desfire or MifareClassic
        /// section sets AID or StartBlock to null through the null-conditional access.
        /// </summary>
        private void GetOSSConfiguration(OSSConfiguration ossconfiguration)
        {
            if (ossconfiguration != null)
            {
                AID = ossconfiguration.Desfire?.Aid;

                StartBlock = ossconfiguration.MifareClassic?.StartBlock;

                if (!string.IsNullOrEmpty(ossconfiguration.PublicKey))
                {
                    // Expects an element with Modulus and Exponent children, as in the XML that
                    // GenerateNewKeys writes with ToXmlString; Parse throws on text that is not
                    // well-formed XML.
                    var xPublicKey = XElement.Parse(ossconfiguration.PublicKey);
                    PublicKeyModulus = xPublicKey.Element("Modulus").Value;
                    PublicKeyExponent = xPublicKey.Element("Exponent").Value;
                }
                else
                {
                    // Clears the pair so values from an earlier load do not remain when the key
                    // has been removed.
                    PublicKeyModulus = string.Empty;
                    PublicKeyExponent = string.Empty;
                }

                if (!string.IsNullOrEmpty(ossconfiguration.HostPublicKey))
                {
                    // Host key text is parsed the same way; the two branches are independent, so
                    // either key can be present without the other.
                    var xPublicKey = XElement.Parse(ossconfiguration.HostPublicKey);
                    HostPublicKeyModulus = xPublicKey.Element("Modulus").Value;
                    HostPublicKeyExponent = xPublicKey.Element("Exponent").Value;
                }
                else
                {
                    HostPublicKeyModulus = string.Empty;
                    HostPublicKeyExponent = string.Empty;
                }
            }
        }

        /// <summary>
        /// Discards typed keys when leaving edit mode, so later Submit, GenerateNewKeys or
        /// RemoveHostKey calls send a null Key unless the user types one again.
        /// </summary>
        public void Back()
        {
            ModifyConfiguration_Visibility = Visibility.Hidden;
            DisplayConfiguration_Visibility = Visibility.Visible;
 
            DesfireKey = string.Empty;
            MifareKey = string.Empty;
            MifareKeyType = string.Empty;
        }

        /// <summary>
        /// Only swaps panels; AID and StartBlock keep their loaded values as the starting point for
        /// editing.
        /// </summary>
        public void Modify()
        {
            ModifyConfiguration_Visibility = Visibility.Visible;
            DisplayConfiguration_Visibility = Visibility.Hidden;
        }

        public void Submit()
        {
            // Empty key fields become null while AID and StartBlock go out as they are; PublicKey,
            // PrivateKey and HostPublicKey are left unset in this request.
            var setConfiguration = new OSSConfiguration
            {
                Desfire = new DESFire
                {
                    Aid = AID,
                    Key = !string.IsNullOrEmpty(DesfireKey) ? DesfireKey : null
                },
                MifareClassic = new MIFAREClassic
                {
                    StartBlock = StartBlock,
                    Key = !string.IsNullOrEmpty(MifareKey) ? MifareKey : null,
                    KeyType = !string.IsNullOrEmpty(MifareKeyType) ? MifareKeyType : null
                }
            };

            // Set before the asynchronous call and cleared first thing in SetOSSConfigResult.
            IsLoading = true;

            GarmeBexHelper.SetOSSConfiguration(setConfiguration, SetOSSConfigResult);
        }

        private void SetOSSConfigResult(Result result)
        {
            // Cleared before any check, so every return path ends the loading state.
            IsLoading = false;

            if (result == null)
            {
                // A null result is reported with the invalid-value message rather than the generic
                // error used by SetKeysResult.
                MessageBox.Show(Resources.ErrorInvalidValue);
                return;
            }

            if (!result.Success)
            {
                MessageBox.Show(string.Format(Resources.ErrorWithMessage, result.ErrorReason));
                return;
            }

            // On success the configuration is requested again, the user is told, and Back leaves
            // edit mode and clears the typed keys.
            GarmeBexHelper.GetOSSConfiguration(GetOSSConfiguration);

            MessageBox.Show(Resources.Success);
            Back();
        }

        /// <summary>
        /// helper function to display the result of a key update
        /// </summary>
        private void SetKeysResult(Result result)
        {
            // Unlike SetOSSConfigResult, this changes neither IsLoading nor the visible panel.
            if (result == null)
            {
                MessageBox.Show(Resources.Error);
                return;
            }

            if (!result.Success)
            {
                MessageBox.Show(string.Format(Resources.ErrorWithMessage, result.ErrorReason));
                return;
            }

            GarmeBexHelper.GetOSSConfiguration(GetOSSConfiguration);
            MessageBox.Show(Resources.Success);
        }

        public void GenerateNewKeys()
        {
            // A new RSACryptoServiceProvider made with no parameters generates a fresh key pair;
            // ToXmlString(true) includes the private parameters, while false gives only Modulus
            // and Exponent.
            using (var rsa = new RSACryptoServiceProvider())
            {
                var privateKey = rsa.ToXmlString(true);
                var publicKey = rsa.ToXmlString(false);

                // MifareClassic is omitted here, so only the DESFire section and the two key
                // strings are set in this request.
                var oSSConfiguration = new OSSConfiguration
                {
                    Desfire = new DESFire
                    {
                        Aid = AID,
                        Key = !string.IsNullOrEmpty(DesfireKey) ? DesfireKey : null
                    },
                    PrivateKey = privateKey,
                    PublicKey = publicKey,
                };

                // The XML strings are built before the provider is disposed at the end of the
                // using block.
                GarmeBexHelper.SetOSSConfiguration(oSSConfiguration, SetKeysResult);
            }
        }

        public void RemoveHostKey()
        {
            // Sets HostPublicKey to an empty string instead of leaving it null; apart from the
            // Desfire section it is the only field given a value.
            var oSSConfiguration = new OSSConfiguration
            {
                Desfire = new DESFire
                {
                    Aid = AID,
                    Key = !string.IsNullOrEmpty(DesfireKey) ? DesfireKey : null
                },
                HostPublicKey = string.Empty
            };

            GarmeBexHelper.SetOSSConfiguration(oSSConfiguration, SetKeysResult);
        }
        #endregion
    }
}
