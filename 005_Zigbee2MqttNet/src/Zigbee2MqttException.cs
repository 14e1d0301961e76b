/*
 * Defines the library's exceptions: RequestFailedException for a bridge reply whose status is not
 * "ok" and TimeoutException for no reply in time, both catchable as Zigbee2MqttException.
 */
using System;

namespace Zigbee2MqttNet
{
    public class Zigbee2MqttException : Exception
    {
        public Zigbee2MqttException(string details) : base(details) { }
    }

    public class RequestFailedException : Zigbee2MqttException
    {
        public RequestFailedException(string details) : base(details) { }
    }
    public class TimeoutException : Zigbee2MqttException
    {
        public TimeoutException(string details) : base(details) { }
    }
}
