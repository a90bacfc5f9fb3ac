/*
 * Cylinder entity that, after the shared refresh, reads battery data from cylinder-specific
 * details and keeps it as display text.
 */
using GarmeBex.Entities;

namespace DrareRio.Entities
{
    public class CylinderEntity : DeviceEntity
    {
        #region Public properties
        public string BatteryLevel
        {
            get
            {
                return _battery_level;
            }
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Runs the base refresh first so that Data, State and Details are set. _battery_level
        /// changes only when Details is CylinderDetails; otherwise it keeps its previous value,
        /// which is null on a fresh instance.
        /// </summary>
        public override void RefreshDevice(Device element)
        {
            base.RefreshDevice(element);

            if (element.Details is CylinderDetails cylinderDetails)
            {
                cylinderDetails.RefreshCylinderDetails();

                // Formats with at most one decimal and no trailing zero, so a level of 87.26 gives
                // "87.3" and 50 gives "50".
                this._battery_level = cylinderDetails.Battery.Level.ToString("0.#");
            }
        }

        public override string ToString()
        {
            return string.Format((string)Resources.StringResource.TryFindResource("DevicesToStringCylinder"),
                Data.Name,
                Data.Id,
                Data.TypeId,
                Data.State.IsCoupled,
                Data.State.IsOnline,
                Data.State.Firmware,
                Data.Details.AccessMode,
                Battery);
        }
        #endregion

        #region Private properties
        private string _battery_level;
        #endregion
    }
}
