/*
 * Type, URN and version strings, each initialised to empty rather than null.
 */
using System;

namespace IOTModels.API
{
    public class RegisterDevice
    {
        public string Type { get; set; } = "";
        public string URN { get; set; } = "";
        public string Version { get; set; } = "";
    }
}
