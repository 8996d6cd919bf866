/*
 * Lists the result codes; Success comes first, so its value is zero.
 */
namespace SmartAlm
{
  public enum Error
  {
    Success, AddressInvalid, Exception, LicenseInUse, LicenseInvalid, ProductInvalid
  }
}
