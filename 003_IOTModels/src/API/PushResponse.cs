/*
 * Integer status with device id and payload strings that default to empty rather than null.
 */
namespace IOTModels.API
{
    public class PushResponse
    {
        public int Status { get; set; }
        public string DeviceId { get; set; } = "";
        public string Payload { get; set; } = "";
    }
}
