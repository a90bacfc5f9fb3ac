/*
 * Plain holder that pairs a status string with a message string.
 */
namespace DrareRio.Entities
{
    public class ResultEntity
    {
        public string Status { get; set; }
        public string Message { get; set; }
    }
}
