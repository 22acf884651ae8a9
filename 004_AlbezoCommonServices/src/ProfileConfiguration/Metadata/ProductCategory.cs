/*
 * Exposes one read-only name string, BurdenRate, which returns its own property name.
 */
using System;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
  public  static class ProductCategory

    {
      public static String BurdenRate
      {
          get
          {
              return "BurdenRate";
          }
      }
    }
}
