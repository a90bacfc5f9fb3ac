/*
 * Request operations on a Soltedor box: tag permissions, box information and device listing.
 */
namespace GarmeBex.Interface
{
    using GarmeBex.Entities;
    using System.Collections.Generic;

    public interface ISoltedorBoxRequest
	{
		IEnumerable<TagPermission> GetTagPermissions( string deviceId );
		/// <summary>
		/// Identifies the permission by its integer tpId within the given device.
		/// </summary>
		Result DelTagPermission( string deviceId, int tpId );
        Result SetTagPermission(TagPermission tag, bool ignoreDefault);

        SoltedorBoxInfo GetSoltedorBoxInfo();
		IEnumerable<Device> GetDevices(string status, bool withState, bool withDetails);
	}
}
