/*
 * Derives a public key from a private key, and a shared key from a private and a public key.
 */
namespace SOLTEDOR.Communication.Keys
{
	public interface ICryptoKeyGenerator
	{
		CryptoKey CreatePublicFromPrivateKey(CryptoKey securePrivateKey);

		CryptoKey CreateSharedFromPublicAndPrivateKey(CryptoKey securePrivateKey, CryptoKey securePublicKey);
	}
}
