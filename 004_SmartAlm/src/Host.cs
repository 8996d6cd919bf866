/*
 * Reads this machine's network adapters, either to give one adapter address or to test whether a
 * given address belongs to any adapter.
 */
using System.Net.NetworkInformation;

namespace SmartAlm
{
  public class Host
  {
    public static Mac Mac
    {
      get
      {
        NetworkInterface[] interfaces = NetworkInterface.GetAllNetworkInterfaces();
        for (int i = 0; i < interfaces.Length; i++)
        {
          // Only loopback is skipped, so the result is the first other adapter in the system's
          // listing order, whatever its status.
          if (interfaces[i].NetworkInterfaceType != NetworkInterfaceType.Loopback)
          {
            return new Mac(interfaces[i].GetPhysicalAddress().GetAddressBytes());
          }
        }
        throw new System.ApplicationException("Keine Netzwerkadapter gefunden.");
      }
    }

    public static bool HasMac(Mac mac)
    {
      foreach (var item in NetworkInterface.GetAllNetworkInterfaces())
      {
        // Unlike the Mac property, this also checks loopback adapters; a match needs equal length
        // and every byte equal.
        if (mac.Equals(new Mac(item.GetPhysicalAddress().GetAddressBytes())))
          return true;
      }

      return false;
    }
  }
}
