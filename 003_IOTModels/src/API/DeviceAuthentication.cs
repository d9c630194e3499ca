/*
 * Carries one settable key string, with no validation and no default value.
 */
namespace IOTModels.API
{
    public class DeviceAuthentication
    {
        public string Key { get; set; }
    }
}
