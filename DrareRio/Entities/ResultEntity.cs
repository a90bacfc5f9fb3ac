/*
 * Holds a status string and a message, both settable and initially null.
 */
namespace DrareRio.Entities
{
    public class ResultEntity
    {
        public string Status { get; set; }

        public string Message { get; set; }

        public ResultEntity()
        {
        }
    }
}
