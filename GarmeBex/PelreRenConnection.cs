/*
 * Error kinds and request stages; Generic is 0, so an unset RequestError reads as Generic.
 */
namespace GarmeBex
{
	public enum RequestError
	{
		Generic,
		Unauthorized,
		NotFound,
		ConnectFailure,
		Timeout,
		BadRequest
	}

	public enum RequestStep
	{
		Submit, Response, Error
	}
}
