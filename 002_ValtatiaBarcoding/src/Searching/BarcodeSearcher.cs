/*
 * Maps barcodes to product codes in one shared dictionary and resolves scanned barcodes against
 * it. UploadDataTable, UploadDataModel and AddBarcode fill the dictionary, and each also stores
 * the product code under itself. A key keeps the first product code stored for it, except the raw
 * barcode passed to AddBarcode, which is overwritten. Decode first tries to read the scan as a
 * variable-measure barcode, taking a product code and price from fixed positions, and looks that
 * code up. Failing that, it looks up the whole scan and returns no price. Clear empties the
 * dictionary so a new catalogue can be loaded.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Reflection;

namespace Valtatia.Barcoding.Searching
{
  public class BarcodeSearcher
  {
    /// <summary>
    /// Keys are barcodes, derived barcode variants and product codes, and values are product codes.
    /// Keys are compared as exact strings, so "0123" and "123" are separate entries unless both
    /// were added.
    /// </summary>
    private readonly Dictionary<string, string> _barcodeLookup = new Dictionary<string, string>();
    /// <summary>
    /// In each format, digits must match the scan exactly and become the front of the product code.
    /// A marks item-code digits, P marks price digits read as cents, and C marks the check digit
    /// position. Every default format has a distinct two-digit prefix and the same length, so at
    /// most one can match a given scan; with a replaced list, the first match in list order wins.
    /// </summary>
    public List<string> VariableMeasureBarcodeFormats { get; set; } = new List<string> { "20AAAAAPPPPPC", "21AAAAAPPPPPC", "22AAAAAPPPPPC", "23AAAAAPPPPPC", "24AAAAAPPPPPC", "25AAAAAPPPPPC", "26AAAAAPPPPPC", "27AAAAAPPPPPC", "28AAAAAPPPPPC", "29AAAAAPPPPPC", "02AAAAAPPPPPC" };

    /// <summary>
    /// Returns null when neither the variable-measure product code nor the full scan is in the
    /// lookup. A scan that decodes as variable-measure but whose prefix-plus-item code is unknown
    /// still gets the plain full-scan lookup, and its price is then dropped.
    /// </summary>
    public BarcodeDecodeResult Decode(string barcode)
    {
      BarcodeDecodeResult result = DecodeVariableMeasureBarcode(barcode);

      if (result != null)
      {
        // The decoded prefix-plus-item code, not the full scan, is what must have been loaded for
        // the price to be kept.
        string productCode = FindProductByBarcode(result.ProductCode);
        if (productCode != null)
        {
          return new BarcodeDecodeResult(productCode, result.Price);
        }
      }

      {
        string productCode = FindProductByBarcode(barcode);
        if (productCode != null)
        {
          return new BarcodeDecodeResult(productCode, null);
        }
      }

      return null;
    }

    public void Clear()
    {
      _barcodeLookup.Clear();
    }

    /// <summary>
    /// Each listed barcode column that exists is read row by row, and names not in the table are
    /// skipped silently. Rows where either the product code or that barcode cell is DBNull are
    /// ignored. Cell values go through ToString, so numeric columns work too.
    /// </summary>
    public void UploadDataTable(DataTable source, string productCodeColumnName, params string[] barcodeColumnNames)
    {
      if (source == null)
      {
        throw new ArgumentNullException(nameof(source));
      }

      if (string.IsNullOrEmpty(productCodeColumnName))
      {
        throw new ArgumentNullException(nameof(productCodeColumnName));
      }

      if (!source.Columns.Contains(productCodeColumnName))
      {
        throw new ArgumentException("Product code column not found in DataTable", nameof(productCodeColumnName));
      }

      var productCodeColumn = source.Columns[productCodeColumnName];

      foreach (string barcodeColumnName in barcodeColumnNames)
      {
        if (source.Columns.Contains(barcodeColumnName))
        {
          var barcodeColumn = source.Columns[barcodeColumnName];

          foreach (DataRow row in source.Rows)
          {
            if (!row.IsNull(productCodeColumn) && !row.IsNull(barcodeColumn))
            {
              string productCode = row.IsNull(productCodeColumn) ? null : row[productCodeColumn].ToString();
              if (productCode != null)
              {
                if (!_barcodeLookup.ContainsKey(productCode))
                {
                  // Storing the product code under itself lets a scan of the product code itself
                  // resolve.
                  _barcodeLookup.Add(productCode, productCode);
                }

                string barcode = row.IsNull(barcodeColumn) ? null : row[barcodeColumn].ToString();
                if (barcode != null)
                {
                  if (!_barcodeLookup.ContainsKey(barcode))
                  {
                    _barcodeLookup.Add(barcode, productCode);
                  }

                  // Also stores the integer form, which drops leading zeros and surrounding
                  // whitespace, so "0012345" also stores "12345". Values outside the range of long
                  // are not added this way.
                  if (long.TryParse(barcode, out long barcodeNumber))
                  {
                    if (!_barcodeLookup.ContainsKey(barcodeNumber.ToString()))
                    {
                      _barcodeLookup.Add(barcodeNumber.ToString(), productCode);
                    }
                  }
                }
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Properties are looked up by public name on T, and an unknown barcode property is skipped.
    /// Source is enumerated once per barcode property found. Items with a null product code add
    /// nothing.
    /// </summary>
    public void UploadDataModel<T>(IEnumerable<T> source, string productCodePropertyName, params string[] barcodePropertyNames)
    {
      if (source == null)
      {
        throw new ArgumentNullException(nameof(source));
      }

      if (string.IsNullOrEmpty(productCodePropertyName))
      {
        throw new ArgumentNullException(nameof(productCodePropertyName));
      }

      PropertyInfo productCodeProperty = typeof(T).GetProperty(productCodePropertyName);
      if (productCodeProperty == null)
      {
        throw new ArgumentException("Product code column not found in data model", nameof(productCodePropertyName));
      }

      foreach (string barcodePropertyName in barcodePropertyNames)
      {
        var barcodeProperty = typeof(T).GetProperty(barcodePropertyName);

        if (barcodeProperty != null)
        {
          foreach (T item in source)
          {
            object productCodeValue = productCodeProperty.GetValue(item);

            if (productCodeValue != null)
            {
              if (!_barcodeLookup.ContainsKey(productCodeValue.ToString()))
              {
                _barcodeLookup.Add(productCodeValue.ToString(), productCodeValue.ToString());
              }

              object barcodeValue = barcodeProperty.GetValue(item);

              if (barcodeValue != null)
              {
                if (!_barcodeLookup.ContainsKey(barcodeValue.ToString()))
                {
                  _barcodeLookup.Add(barcodeValue.ToString(), productCodeValue.ToString());
                }

                if (long.TryParse(barcodeValue.ToString(), out long barcodeNumber))
                {
                  if (!_barcodeLookup.ContainsKey(barcodeNumber.ToString()))
                  {
                    _barcodeLookup.Add(barcodeNumber.ToString(), productCodeValue.ToString());
                  }
                }
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Registers the product code under itself, then the barcode plus several derived keys. Every
    /// derived key goes through TryAddBarcode, so it never replaces an existing mapping, while the
    /// raw barcode is finally forced to this product code. A null barcode makes the first
    /// TryAddBarcode call on it throw from the dictionary.
    /// </summary>
    public void AddBarcode(string productCode, string barcode)
    {
      TryAddBarcode(productCode, productCode);
      TryAddBarcode(productCode, barcode);

      #region Split check digit
      if (long.TryParse(barcode, out long fullCode))
      {
        TryAddBarcode(productCode, fullCode.ToString());
      }

      // Strip the presumed barcode check digit
      if (barcode.Length > 1)
      {
        // For example, "40123456" also stores "4012345", so a scan missing its last digit still
        // matches.
        TryAddBarcode(productCode, barcode.Substring(0, barcode.Length - 1));
      }


      if (barcode.Length == 8 || barcode.Length == 13)
      {
        if (long.TryParse(barcode.Substring(0, barcode.Length - 8), out long split))
        {
          TryAddBarcode(productCode, split.ToString());
        }
      }
      #endregion

      #region Strip leading zeros
      // Only one leading zero is removed, so "0012345" adds "012345".
      if (barcode.Length > 1 && barcode.StartsWith("0"))
      {
        TryAddBarcode(productCode, barcode.Substring(1, barcode.Length - 1));
      }
      if (barcode.Length > 2 && barcode.StartsWith("0"))
      {
        TryAddBarcode(productCode, barcode.Substring(1, barcode.Length - 2));
      }
      #endregion

      // Overwrites any earlier mapping, so the latest AddBarcode call owns the exact barcode while
      // its variants stay with whoever stored them first.
      _barcodeLookup[barcode] = productCode;
    }

    /// <summary>
    /// Returns false and leaves the existing product code in place when the key is already present.
    /// A null barcode throws, since Dictionary keys cannot be null.
    /// </summary>
    public bool TryAddBarcode(string productCode, string barcode)
    {
      if (!_barcodeLookup.ContainsKey(barcode))
      {
        _barcodeLookup.Add(barcode, productCode);
        return true;
      }
      else
      {
        return false;
      }
    }

    /// <summary>
    /// Returns null when nothing matches. A 14-character key that misses is retried without its
    /// first character, so "01234567890128" becomes "1234567890128".
    /// </summary>
    public string FindProductByBarcode(string barcode)
    {
      if (_barcodeLookup.TryGetValue(barcode, out string productCode))
      {
        return productCode;
      }

      // For 14-digit barcodes, retry without the first digit
      if (barcode.Length == 14)
      {
        barcode = barcode.Substring(1);
        _barcodeLookup.TryGetValue(barcode, out productCode);
      }

      return productCode;
    }

    /// <summary>
    /// Tries each format in list order and returns the first non-null extraction. Returns null when
    /// none matches or the list is empty.
    /// </summary>
    public BarcodeDecodeResult DecodeVariableMeasureBarcode(string barcode)
    {
      BarcodeDecodeResult result = null;
      foreach (string format in VariableMeasureBarcodeFormats)
      {
        result = ExtractBarcodeData(barcode, format);
        if (result != null)
        {
          break;
        }
      }

      return result;
    }

    /// <summary>
    /// Walks the barcode and format position by position. A length mismatch or any fixed digit that
    /// differs gives null. Format characters other than digits, A, P, C and V are ignored.
    /// </summary>
    private BarcodeDecodeResult ExtractBarcodeData(string barcode, string format)
    {
      string fixedDigits = string.Empty;
      string itemCode = string.Empty;
      string weights = string.Empty;
      string price = string.Empty;
      string checkDigit = string.Empty;

      if (barcode.Length == format.Length)
      {
        for (int i = 0; i < format.Length; i++)
        {
          char formatChar = format[i];
          char barcodeChar = barcode[i];

          switch (formatChar)
          {
            case 'A':
              // Item code
              itemCode = itemCode + barcodeChar;
              break;
            case 'P':
              // Price
              price = price + barcodeChar;
              break;
            case 'C':
              checkDigit = checkDigit + barcodeChar;
              break;
            case 'V':
              weights = weights + barcodeChar;
              break;
            default:
              // Fixed digits in the format must match and are part of the product code
              if (formatChar >= '0' && formatChar <= '9')
              {
                // Returning early here rejects scans whose prefix belongs to another format.
                if (barcodeChar != formatChar)
                  return null;
                fixedDigits = fixedDigits + barcodeChar;
              }
              break;
          }
        }

        // Needs at least one product-code digit and a parseable price.
        if (fixedDigits.Length + itemCode.Length > 0 && price.Length > 0 && decimal.TryParse(price, out decimal priceNumber))
        {
          // For example, format "21AAAAAPPPPPC" with scan "2112345001995" gives fixed "21", item
          // "12345" and price "00199". That yields product code "2112345" and price 1.99.
          return new BarcodeDecodeResult(fixedDigits + itemCode, priceNumber / 100);
        }
      }

      return null;
    }
  }
}
