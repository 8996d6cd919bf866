/*
 * Describes a product by its name and its licensing type, concurrent or node-locked.
 */
using System;

namespace SmartAlm
{
  /// <summary>
  /// Deriving from MarshalByRefObject lets other application domains use this object through a
  /// proxy.
  /// </summary>
  public class Product : MarshalByRefObject
  {
    public enum ProductType
    {
      Concurrent,
      Nodelocked
    }

    private String name;
    private ProductType type;

    public Product(String name, ProductType type)
    {
      // The setters are private, so these values are fixed once constructed.
      Name = name;
      Type = type;
    }

    public String Name
    {
      get { return name; }
      private set { name = value; }
    }

    public ProductType Type
    {
      get { return type; }
      private set { type = value; }
    }
  }
}
