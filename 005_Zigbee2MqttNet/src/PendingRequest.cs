/*
 * Ties one outstanding bridge request to the reply that completes it. The requesting thread blocks
 * in WaitForResponse, and the MQTT receive thread calls SetResponseReceived once the transaction
 * id matches.
 */
using Zigbee2MqttNet.Models;
using System.Threading;

namespace Zigbee2MqttNet
{
    class PendingRequest
    {
        #region Attributes

        private ManualResetEventSlim _responseReceivedEvent;

        #endregion Attributes

        #region Properties

        public string Id { get; private set; }
        public RequestResponse Response { get; private set; }

        #endregion Properties

        #region Constructor

        public PendingRequest(string id)
        {
            Id = id;
            _responseReceivedEvent = new ManualResetEventSlim(false);
        }

        #endregion Constructor

        #region Methods

        public bool WaitForResponse(int timeoutMs)
        {
            return _responseReceivedEvent.Wait(timeoutMs);
        }

        public void SetResponseReceived(RequestResponse response)
        {
            // Response is stored before the event is set, so the released waiter reads it.
            Response = response;
            _responseReceivedEvent.Set();
        }

        #endregion Methods
    }
}
