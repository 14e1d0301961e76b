/*
 * Wraps a page request that carries znet-ip; the constructor throws KeyNotFoundException when the
 * key is absent, so readers of ZNetIp can rely on the key being present.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZigbeePlus.FeaturePages
{
  public class ZNetSelectedJsonRequest : JsonRequest
  {
    protected const string ZNetIpKey = "znet-ip";
    public string ZNetIp {
      get => Get(ZNetIpKey);
      private set => Put(ZNetIpKey, value);
    }

    public ZNetSelectedJsonRequest(JsonRequest request) : base(request)
    {
      if (request.Contains(ZNetIpKey) == false)
      {
        throw new System.Collections.Generic.KeyNotFoundException(ZNetIpKey + " key not found in data");
      }
    }
  }
}
