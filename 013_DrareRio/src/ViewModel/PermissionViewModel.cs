/*
 * Holds one permission as a name and a boolean value, with no behaviour of its own.
 */
using GarmeBex.Entities;

namespace DrareRio.ViewModel
{
    public class PermissionViewModel
    {
        #region Fields
        public string Name { get; set; }
        public bool Value { get; set; }
        #endregion
    }
}
