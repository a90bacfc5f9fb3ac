/*
 * A read-only contract for one device: it has only getters, so code that binds to it can read the
 * device's record, configuration, state, event rows and display strings but cannot change them
 * through this interface.
 */
using System.Collections.Generic;
using GarmeBex.Entities;

namespace DrareRio.Entities
{
    /// <summary>
    /// The read-only view of a device that the app's screens bind to.
    /// </summary>
    public interface IDevice
    {
        Device Data { get; }
        /// <summary>
        /// The event rows are view models from DrareRio.ViewModel, so this entity interface depends
        /// on the UI layer.
        /// </summary>
        IEnumerable<ViewModel.EventViewModel> ListOfEvents { get; }
        string AccessMode { get; }
        string TpsName { get; }
        DeviceConfiguration Config { get; }
        bool IsOnline { get; }
        bool IsCoupled { get; }
        string Id { get; }
        string Name { get; }
        string StoredLastActivity { get; }
        string ParentId { get; }
        string ParentName { get; }
        DeviceDetails Details { get; }
        DeviceState State { get; }
        string Status { get; }
        DeviceEntity.Devicetype Type { get; }
        string Battery { get; }
    }
}
