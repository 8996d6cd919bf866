/*
 * Holds an adapter address as bytes and converts it to and from dash-separated hex text; bytes 10
 * and 255 print as "0A-FF".
 */
using System;
using System.Globalization;

namespace SmartAlm
{
  public class Mac : MarshalByRefObject
  {
    private byte[] address;

    public Mac(String value)
    {
      // Always six bytes: fewer hex parts leave trailing zeros, and a seventh part throws when the
      // index passes the end.
      this.address = new byte[6];
      int i = 0;
      foreach (String str in value.Split('-'))
      {
        address[i++] = byte.Parse(str, NumberStyles.AllowHexSpecifier);
      }
    }

    public Mac(byte[] value)
    {
      // Keeps the caller's array itself, so its length can differ from six and later changes to
      // that array show here.
      this.address = value;
    }

    public override string ToString()
    {
      String mac = "";
      foreach (byte b in this.address)
      {
        if (mac.Length > 0)
        {
          mac += "-";
        }
        mac += b.ToString("X2");
      }
      return mac;
    }

    public bool Equals(Mac obj)
    {
      if (this.address.Length == obj.address.Length)
      {
        for (int i = 0; i < this.address.Length; i++)
        {
          if (this.address[i] != obj.address[i])
          {
            return false;
          }
        }
        return true;
      }
      return false;
    }

    /// <summary>
    /// Returns the stored array, so callers that modify it modify this address.
    /// </summary>
    public byte[] ToByte()
    {
      return this.address;
    }
  }
}
