/*
 * Connection settings: a read-only flag and a response timeout.
 */
namespace GarmeBex.Interface
{
    public interface ISoltedorBoxConnection
    {
        bool IsReadOnly { get; set; }
        int ResponseTimeout { get; set; }
	}
}
