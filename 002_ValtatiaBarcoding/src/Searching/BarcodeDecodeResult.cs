/*
 * Holds a resolved product code and, for variable-measure barcodes, its decoded price.
 */
namespace Valtatia.Barcoding.Searching
{
  public class BarcodeDecodeResult
  {
    public string ProductCode { get; }

    public decimal? Price { get; }

    internal BarcodeDecodeResult(string productCode, decimal? price)
    {
      ProductCode = productCode;
      Price = price;
    }
  }
}
