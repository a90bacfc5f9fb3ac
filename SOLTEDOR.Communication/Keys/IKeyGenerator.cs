/*
 * Creates keys of a given byte length and derives public and shared keys from raw bytes.
 */
namespace SOLTEDOR.Communication.Keys
{
	public interface IKeyGenerator
	{
		byte[] CreateKey(int lengthInBytes);

		byte[] CreatePublicKey(byte[] myPrivateKey);

		byte[] CreateSharedKey(byte[] myPrivateKey, byte[] someonesPublicKey);
	}
}
