/*
 * Confirms a password-change request by forwarding the device and confirmation value to the window
 * manager.
 */
using Caliburn.Micro;
using DrareRio.Entities;
using DrareRio.View.Popups;

namespace DrareRio.ViewModel
{
    public partial class ChangeMasterPasswordViewModel : Screen
    {
        public void Accept()
        {
            // Only ChangePassword does anything; other request types fall through silently.
            switch (RequestType)
            {
                case RequestType.ChangePassword:
                    _windowManager.ChangeMasterPassword(_deviceId, Confirm); 
                    break;
            }
        }
    }
}
