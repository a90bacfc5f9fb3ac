/*
 * Yields the shared key that the factory stores in a device's routing.
 */
using SOLTEDOR.Dialogs;

namespace SOLTEDOR.Communication.Keys
{
	public interface IKeyProvider
	{
		CryptoKey GetSharedKey(SoltedorAddress sourceAddress, SoltedorAddress targetAddress, byte[] targetPublicKey);
	}
}
