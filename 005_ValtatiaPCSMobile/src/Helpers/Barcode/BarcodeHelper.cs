/*
 * Turns a scanned barcode into a ProductBarcodeEntity by trying a fixed sequence of
 * format-specific parsers: plain product code, EAN-13 with optional embedded price, 20-character
 * pallet label, SSCC, GS1-128, and 22- and 27-character custom layouts. Each parser decodes the
 * scan and looks the product up in App.Database. ParseBarcode runs them in order and returns the
 * first non-null result. The parsers it calls catch and log their own exceptions, so a null from
 * one just passes the scan on to the next. When none matches, ParseBarcode throws, choosing the
 * exception from the static price-embedded flag that ParseShortBarcode set during the same call;
 * separate entry points read carcass labels and serial numbers, and GetEAN128 wraps GS1-128
 * parsing with an optional retry.
 */
using Valtatia.Barcoding.Parsing;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Models;
using System;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
	public class BarcodeHelper
	{
		/// <summary>
		/// Set by each ParseShortBarcode call that gets as far as building its EAN13Parser, and
		/// read by ParseBarcode to choose between AlertException and ProductNotFoundException once
		/// every parser has failed. Being static, it is shared by all callers, so it only describes
		/// the current scan when read right after ParseShortBarcode ran for that scan.
		/// </summary>
		private static bool m_blnIsPriceEmbedded = false;

		/// <summary>
		/// Looks a cleaned barcode up as a product barcode and builds an entity with quantity 1 and
		/// weight 0 from the stored product. Returns null when no product is found, when its
		/// description is blank, or when anything throws, in which case the exception is logged
		/// first.
		/// </summary>
		private static ProductBarcodeEntity ParseFullBarcode(string strBarcode)
		{
			ProductBarcodeEntity oModel = null;
			try
			{
				strBarcode = BarcodeCleaner.Clean(strBarcode);
				Product objProduct = App.Database.GetProduct(strBarcode, true);
				// A 13-character EAN-13 is retried without its last character, the check digit,
				// e.g. 5012345678900 is looked up as 501234567890.
				if (objProduct == null && strBarcode.Length == 13)
				{
					objProduct = App.Database.GetProduct(strBarcode.Substring(0, 12), true);
				}
				if (objProduct == null) return null;

				if (objProduct != null && objProduct.ProductDescription.Trim().Length > 0)
				{
					oModel = new ProductBarcodeEntity();
					oModel.FullBarcode = strBarcode;
					oModel.ProductCode = objProduct.ProductCode;
					oModel.ProductEANBarcode = objProduct.ProductEANBarcode;
					oModel.ProductDescription = objProduct.ProductDescription;
					oModel.ProductQty = 1;
					oModel.ProductWeight = 0;
					oModel.IsPallet = false;
					oModel.ProductFixedWeight = objProduct.ProductFixWeight;
					oModel.ProductMinWeight = objProduct.ProductMinWeight;
					oModel.PiecesDependant = objProduct.ProductPiecesDependent;
					oModel.Pieces = objProduct.ProductPieces;
					oModel.ProductWeightBase = objProduct.ProductWeightBase;
					oModel.ProductCategoryDescription = objProduct.ProductCategoryDescription;
					oModel.GradeCode = objProduct.ProductGrade;
					oModel.ProductPackage = objProduct.ProductPackage;
					oModel.ProductExport = objProduct.ProductExport;
					oModel.ProductSpeciesCode = objProduct.SpeciesCode;
					oModel.ProductPrice = objProduct.ProductPrice;
					oModel.HasSerialNo = false;
				}
				return oModel;
			}
			catch (Exception ex)
			{
				App.Database.AddLogs(ex);
				return null;
			}
		}

		/// <summary>
		/// Parses an EAN-13 style scan with EAN13Parser using the configured price-embedded format,
		/// finds the product through a chain of fallback lookups, and for codes that carry a price
		/// derives a weight from it. Returns null when no product with a non-blank description is
		/// found or anything throws.
		/// </summary>
		private static ProductBarcodeEntity ParseShortBarcode(string strBarcode, string strSymbolName)
		{
			string strBarcodeFormat = MyDeclaration.PriceEmbeddedBarcodeFormat;
			ProductBarcodeEntity oModel = null;
			try
			{
				strBarcode = BarcodeCleaner.Clean(strBarcode);
				EAN13Parser oModelParser = new EAN13Parser(strBarcode, strBarcodeFormat, strSymbolName);
				// Recorded before any lookup, so ParseBarcode can still report that the scan was
				// price-embedded when no product is found.
				m_blnIsPriceEmbedded = oModelParser.IsEAN13RetailEmbeddedBarcode;

				string strCustomerProductCode = oModelParser.ProductCode;
				Product objProduct = null;
				// Price-embedded codes are matched through GetProductByCustCode, first on the full
				// parsed code and then on its first six characters.
				if (oModelParser.IsEAN13RetailEmbeddedBarcode)
				{
					string strProductCode = strCustomerProductCode;
					objProduct = App.Database.GetProductByCustCode(strProductCode);
					if (objProduct == null)
					{
						objProduct = App.Database.GetProductByCustCode(strProductCode.Substring(0, 6));
					}
				}
				else
				{
					objProduct = App.Database.GetProduct(oModelParser.ProductCode, true);
					if (objProduct == null)
					{
						// Retried with the parsed code converted to a long and back to decimal
						// text.
						long lngProductCode = Converters.ConvertToLong(oModelParser.ProductCode);
						objProduct = App.Database.GetProduct(lngProductCode.ToString(), true);
					}
				}
				// Whichever branch ran above, these fallbacks run in order until one finds a
				// product: the barcode without its last character if it has 13 or 12 characters,
				// then the whole cleaned barcode, then the barcode without its first character.
				if (objProduct == null && strBarcode.Length == 13)
				{
					objProduct = App.Database.GetProduct(strBarcode.Substring(0, 12), true);
				}
				if (objProduct == null && strBarcode.Length == 12)
				{
					objProduct = App.Database.GetProduct(strBarcode.Substring(0, 11), true);
				}
				if (objProduct == null)
				{
					objProduct = App.Database.GetProduct(strBarcode, true);
				}
				if (objProduct == null)
				{
					// Drops the first character, e.g. 0123456789012 is looked up as 123456789012.
					objProduct = App.Database.GetProduct(strBarcode.Substring(1, strBarcode.Length - 1), true);
				}
				if (objProduct != null && objProduct.ProductDescription.Trim().Length > 0)
				{
					oModel = new ProductBarcodeEntity();
					oModel.FullBarcode = strBarcode;
					// A product with no price is read as 0, so no weight is derived from it.
					decimal decProductPrice = objProduct.ProductPrice ?? 0M;
					decimal decCalculatedWeight;
					decCalculatedWeight = 0M;
					// Weight is the label price divided by the stored unit price, e.g. a label
					// price of 12.50 with a product price of 5.00 gives 2.5; if either price is
					// zero or less the weight stays 0.
					if (oModelParser.ProductPrice > 0 && decProductPrice > 0)
					{
						decCalculatedWeight = oModelParser.ProductPrice / decProductPrice;
					}
					oModel.ProductCode = objProduct.ProductCode;
					oModel.ProductEANBarcode = objProduct.ProductEANBarcode;
					oModel.ProductDescription = objProduct.ProductDescription;
					oModel.ProductQty = 1;
					oModel.ProductWeight = decCalculatedWeight;
					oModel.IsPallet = false;
					oModel.ProductFixedWeight = objProduct.ProductFixWeight;
					oModel.ProductMinWeight = objProduct.ProductMinWeight;
					oModel.PiecesDependant = objProduct.ProductPiecesDependent;
					oModel.Pieces = objProduct.ProductPieces;
					oModel.ProductWeightBase = objProduct.ProductWeightBase;
					oModel.ProductCategoryDescription = objProduct.ProductCategoryDescription;
					oModel.GradeCode = objProduct.ProductGrade;
					oModel.ProductTraceble = objProduct.ProductTraceble;
					oModel.SupplyAsTraceable = objProduct.SupplyAsTraceable;
					oModel.ProductPackage = objProduct.ProductPackage;
					oModel.ProductExport = objProduct.ProductExport;
					oModel.ProductSpeciesCode = objProduct.SpeciesCode;
					oModel.ProductPrice = objProduct.ProductPrice;
					// BarcodePrice keeps the price read from the label, while ProductPrice is the
					// stored price used as the divisor above.
					oModel.BarcodePrice = oModelParser.ProductPrice;
					oModel.ProductTypeID = objProduct.ProductTypeID;
					oModel.HasSerialNo = false;
				}
				else return null;
			}
			catch (Exception ex)
			{
				App.Database.AddLogs(ex);
				return null;
			}
			return oModel;
		}

		/// <summary>
		/// Treats the trimmed scan itself as a product barcode, without passing it through
		/// BarcodeCleaner. Unlike the other parsers it accepts a product whose description is
		/// blank. Returns null when nothing matches or the lookup throws.
		/// </summary>
		private static ProductBarcodeEntity ParseProductCode(string strBarcode)
		{
			ProductBarcodeEntity oModel = null;
			try
			{
				Product objProduct = App.Database.GetProduct(strBarcode, true);
				if (objProduct != null)
				{
					oModel = new ProductBarcodeEntity();
					oModel.FullBarcode = strBarcode;
					oModel.ProductCode = objProduct.ProductCode;
					oModel.ProductEANBarcode = objProduct.ProductEANBarcode;
					oModel.ProductDescription = objProduct.ProductDescription;
					oModel.ProductQty = 1;
					oModel.ProductWeight = 0;
					oModel.IsPallet = false;
					oModel.ProductFixedWeight = objProduct.ProductFixWeight;
					oModel.ProductMinWeight = objProduct.ProductMinWeight;
					oModel.PiecesDependant = objProduct.ProductPiecesDependent;
					oModel.Pieces = objProduct.ProductPieces;
					oModel.ProductWeightBase = objProduct.ProductWeightBase;
					oModel.ProductCategoryDescription = objProduct.ProductCategoryDescription;
					oModel.GradeCode = objProduct.ProductGrade;
					oModel.ProductPackage = objProduct.ProductPackage;
					oModel.ProductExport = objProduct.ProductExport;
					oModel.ProductPrice = objProduct.ProductPrice;
					oModel.ProductSpeciesCode = objProduct.SpeciesCode;
					oModel.ProductTraceble = objProduct.ProductTraceble;
					oModel.SupplyAsTraceable = objProduct.SupplyAsTraceable;
					oModel.ProductTypeID = objProduct.ProductTypeID;
					oModel.HasSerialNo = false;
				}
				else return null;
				return oModel;
			}
			catch (Exception ex)
			{
				App.Database.AddLogs(ex);
				return null;
			}
		}

		/// <summary>
		/// Recognises a 20-character cleaned barcode and reads a pallet number from it; any other
		/// length gives null. No product is looked up, so the entity has empty product codes and is
		/// marked as a pallet with a serial number.
		/// </summary>
		public static ProductBarcodeEntity ParsePalletBarcode(string strBarcode, int intLength = 9)
		{
			ProductBarcodeEntity oModel = null;
			try
			{
				strBarcode = BarcodeCleaner.Clean(strBarcode);

				// A cleaned barcode shorter than three characters makes this Substring throw; the
				// exception is logged and null returned.
				string str = strBarcode.Substring(3);
				if (strBarcode.Length == 20)
				{
					oModel = new ProductBarcodeEntity();
					oModel.FullBarcode = strBarcode;
					str = str.Substring(0, str.Length - 1);
					// Drops the first three characters and then the last one, and takes the final
					// intLength characters; with the default 9 the pallet number comes from
					// zero-based positions 10 to 18 of the 20. An intLength above 16 throws, which
					// is logged and gives null.
					oModel.PalletNo = GeneralMethods.ParseInteger(str.Substring(str.Length - intLength));
					oModel.ProductCode = "";
					oModel.ProductEANBarcode = "";
					oModel.ProductQty = 1;
					oModel.ProductWeight = 0;
					oModel.IsPallet = true;
					oModel.HasSerialNo = true;
				}
			}
			catch (Exception ex)
			{
				App.Database.AddLogs(ex);
				return null;
			}
			return oModel;
		}

		/// <summary>
		/// Parses a GS1-128 scan, looks the product up by ValueBarcodeWOCheckDigit, then copies
		/// dates, count, net weight and serial number from the application identifiers, filling
		/// gaps from the stored product. Returns null when that value is empty, when no product
		/// with a non-blank description is found, or on any exception, including the one raised
		/// when GetEAN128 returns null.
		/// </summary>
		public static ProductBarcodeEntity ParseGS1128Code(string strBarcode)
		{
			ProductBarcodeEntity oModel = null;
			try
			{
				strBarcode = BarcodeCleaner.Clean(strBarcode);
				EAN128 oModelParser = GetEAN128(strBarcode);
				// A missing value becomes empty, so the length check gives null instead of
				// throwing.
				string strEANBarcode = oModelParser.ValueBarcodeWOCheckDigit ?? "";
				if (strEANBarcode.Trim().Length > 0)
				{
					Product objProduct = App.Database.GetProduct(strEANBarcode, true);
					if (objProduct == null)
					{
						// Retries without the first character of the value.
						objProduct = App.Database.GetProduct(strEANBarcode.Substring(1, strEANBarcode.Length - 1), true);
					}
					if (objProduct != null && objProduct.ProductDescription.Trim().Length > 0)
					{
						// When GenerateDummySerialNo is on and a traceable product's label has no
						// serial number, a serial is built from the current time (two-digit year,
						// day, month, hours, minutes, seconds and five fractional digits). The
						// barcode is then recompiled so that FullBarcode includes the serial.
						if (AppSettings.Instance.GenerateDummySerialNo && !oModelParser.HasSerialNo && objProduct.ProductTraceble)
						{
							string strSerialNo = DateTime.Now.ToString("yyddMMHHmmssfffff");
							oModelParser.SerialNo = strSerialNo;
							strBarcode = oModelParser.Compile();
						}

						oModel = new ProductBarcodeEntity();
						oModel.FullBarcode = strBarcode;
						oModel.ProductCode = objProduct.ProductCode;
						oModel.ProductEANBarcode = strEANBarcode;
						oModel.ProductDescription = objProduct.ProductDescription;
						// Use-by takes precedence, and best-before is used only when there is no
						// use-by; HasUseBy and HasBestBeforeDate record which one the label
						// actually carried.
						if (oModelParser.HasUseBy)
						{
							oModel.UseBy = oModelParser.ValueUseBy;
						}
						else if (oModelParser.HasBestBeforeDate)
						{
							oModel.UseBy = oModelParser.ValueBestBeforeDate;
						}
						else oModel.UseBy = null;

						oModel.HasUseBy = oModelParser.HasUseBy;
						oModel.HasBestBeforeDate = oModelParser.HasBestBeforeDate;

						//************** Count/Quantity ***********************
						if (oModelParser.HasCount) oModel.ProductQty = Converters.ConvertToInteger(oModelParser.Count.ToString());
						else oModel.ProductQty = 1;
						// HasCount tells callers whether the quantity came from the label; the
						// pieces rule below may still replace the default of 1.
						oModel.HasCount = oModelParser.HasCount;
						//*****************************************************

						//**************** NetWeight *********************
						if (oModelParser.HasNetWeight) oModel.ProductWeight = oModelParser.ValueNetWeight;
						else oModel.ProductWeight = 0;
						oModel.HasNetWeight = oModelParser.HasNetWeight;
						//*****************************************************

						//**************** Sync Pieces **************************
						if (!oModelParser.HasCount && objProduct.ProductPiecesDependent && objProduct.ProductPieces > 0)
						{
							oModel.ProductQty = objProduct.ProductPieces;
						}

						//**************** Product with No Weight *********************
						if (!oModelParser.HasNetWeight && objProduct.ProductFixWeight != null &&
							objProduct.ProductFixWeight > 0)
						{
							oModel.ProductWeight = objProduct.ProductFixWeight.Value;
						}
						//*****************************************************

						//**************** Parse SerialNo *********************
						oModel.HasSerialNo = oModelParser.HasSerialNo;
						if (oModelParser.HasSerialNo)
						{
							string strSerialNo = oModelParser.SerialNo;
							long lngSerialNo = -1;
							// A purely numeric serial is normalised through long, so 000123
							// becomes 123; a serial that is not numeric or does not fit in a long
							// is kept as read. Both serial fields get the same value.
							if (long.TryParse(strSerialNo, out lngSerialNo))
							{
								strSerialNo = lngSerialNo.ToString();
							}
							oModel.ProductSerialNo = strSerialNo;
							oModel.ProductExternalSerialNo = strSerialNo;
						}
						//*****************************************************

						//**************** Dates **********************************
						oModel.PackedDate = oModelParser.HasPackDate ? oModelParser.ValuePackDate : (DateTime?)null; ;
						oModel.ProductionDate = oModelParser.HasProductionDate ? oModelParser.ValueProductionDate : (DateTime?)null; ;
						oModel.HasPackedDate = oModelParser.HasPackDate;
						oModel.HasProductionDate = oModelParser.HasProductionDate;
						//*****************************************************

						//**************** No Pallets *********************
						oModel.IsPallet = false;
						//*****************************************************

						//**************** All Product Details *********************
						oModel.ProductFixedWeight = objProduct.ProductFixWeight;
						oModel.ProductMinWeight = objProduct.ProductMinWeight;
						oModel.PiecesDependant = objProduct.ProductPiecesDependent;
						oModel.Pieces = objProduct.ProductPieces;
						oModel.ProductWeightBase = objProduct.ProductWeightBase;
						oModel.ProductCategoryDescription = objProduct.ProductCategoryDescription;
						oModel.GradeCode = objProduct.ProductGrade;
						oModel.ProductPackage = objProduct.ProductPackage;
						oModel.ProductExport = objProduct.ProductExport;
						oModel.ProductSpeciesCode = objProduct.SpeciesCode;
						oModel.ProductPrice = objProduct.ProductPrice;
						oModel.ProductTraceble = objProduct.ProductTraceble;
						oModel.SupplyAsTraceable = objProduct.SupplyAsTraceable;
						oModel.ProductTypeID = objProduct.ProductTypeID;
						//*****************************************************

						oModel.HasAmountPayable = oModelParser.HasAmountPayable;
					}
					else return null;
				}
				else return null;
			}
			catch (Exception ex)
			{
				App.Database.AddLogs(ex);
				return null;
			}
			return oModel;
		}

		/// <summary>
		/// Handles 22-character labels in the CustomParser layout. It looks the product up by the
		/// six-character PLU code, then by that code with the SupplierPLUCodePrefix config value in
		/// front. Weight, production date and serial come from the label.
		/// </summary>
		private static ProductBarcodeEntity ParseCustomCode(string strBarcode)
		{
			ProductBarcodeEntity oModel = null;
			string strAddPrefix = "";
			try
			{
				strBarcode = BarcodeCleaner.Clean(strBarcode);

				// When the config row is absent the prefix stays empty and the second lookup
				// repeats the first.
				Config objConfig = App.Database.GetConfig("SupplierPLUCodePrefix");
				if (objConfig != null)
				{
					strAddPrefix = objConfig.ConfigValue;
				}

				if (strBarcode.Trim().Length == 22)
				{
					CustomParser oModelParser = new CustomParser(strBarcode);
					string strEANBarcode = oModelParser.PLUCode;
					Product objProduct = App.Database.GetProduct(strEANBarcode, true);
					if (objProduct == null)
					{
						objProduct = App.Database.GetProduct(strAddPrefix + strEANBarcode, true);
					}

					if (objProduct != null && objProduct.ProductDescription.Trim().Length > 0)
					{
						oModel = new ProductBarcodeEntity();
						oModel.FullBarcode = strBarcode;
						oModel.ProductCode = objProduct.ProductCode;
						oModel.ProductEANBarcode = objProduct.ProductEANBarcode;
						oModel.ProductDescription = objProduct.ProductDescription;
						oModel.ProductQty = 1;
						oModel.ProductWeight = oModelParser.Weight;
						oModel.ProductSerialNo = oModelParser.SerialNo;
						oModel.ProductExternalSerialNo = oModelParser.SerialNo;
						oModel.ProductionDate = oModelParser.ProductionDate;
						oModel.IsPallet = false;
						oModel.ProductFixedWeight = objProduct.ProductFixWeight;
						oModel.ProductMinWeight = objProduct.ProductMinWeight;
						oModel.PiecesDependant = objProduct.ProductPiecesDependent;
						oModel.Pieces = objProduct.ProductPieces;
						oModel.ProductWeightBase = objProduct.ProductWeightBase;
						oModel.ProductCategoryDescription = objProduct.ProductCategoryDescription;
						oModel.GradeCode = objProduct.ProductGrade;
						oModel.ProductPackage = objProduct.ProductPackage;
						oModel.ProductExport = objProduct.ProductExport;
						oModel.ProductSpeciesCode = objProduct.SpeciesCode;
						oModel.ProductPrice = objProduct.ProductPrice;
						oModel.ProductTraceble = objProduct.ProductTraceble;
						oModel.SupplyAsTraceable = objProduct.SupplyAsTraceable;
						oModel.ProductTypeID = objProduct.ProductTypeID;
						// HasSerialNo is set since CustomParser always supplies a serial, namely
						// the whole label.
						oModel.HasSerialNo = true;
					}
					else return null;
				}
				else return null;
			}
			catch (Exception ex)
			{
				App.Database.AddLogs(ex);
				return null;
			}
			return oModel;
		}

		/// <summary>
		/// Handles 27-character labels in the CustomParser2 layout, matching the product only on
		/// the eight-character AltBarcode. Weight, production date and serial come from the label.
		/// </summary>
		private static ProductBarcodeEntity ParseCustomCode2(string strBarcode)
		{
			ProductBarcodeEntity oModel = null;
			try
			{
				strBarcode = BarcodeCleaner.Clean(strBarcode);
				if (strBarcode.Trim().Length == 27)
				{
					CustomParser2 oModelParser = new CustomParser2(strBarcode);
					string strAltBarcode = oModelParser.AltBarcode;
					Product objProduct = App.Database.GetProduct(strAltBarcode, true);

					if (objProduct != null && objProduct.ProductDescription.Trim().Length > 0)
					{
						oModel = new ProductBarcodeEntity();
						oModel.FullBarcode = strBarcode;
						oModel.ProductCode = objProduct.ProductCode;
						oModel.ProductEANBarcode = objProduct.ProductEANBarcode;
						oModel.ProductDescription = objProduct.ProductDescription;
						oModel.ProductQty = 1;
						oModel.ProductWeight = oModelParser.Weight;
						oModel.ProductSerialNo = oModelParser.SerialNo;
						oModel.ProductExternalSerialNo = oModelParser.SerialNo;
						oModel.ProductionDate = oModelParser.ProductionDate;
						oModel.IsPallet = false;
						oModel.ProductFixedWeight = objProduct.ProductFixWeight;
						oModel.ProductMinWeight = objProduct.ProductMinWeight;
						oModel.PiecesDependant = objProduct.ProductPiecesDependent;
						// A piece count from the label overrides the product's stored pieces only
						// when it is positive; zero or less falls back to the product value.
						if (oModelParser.Pieces > 0) oModel.Pieces = oModelParser.Pieces;
						else oModel.Pieces = objProduct.ProductPieces;
						oModel.ProductWeightBase = objProduct.ProductWeightBase;
						oModel.ProductCategoryDescription = objProduct.ProductCategoryDescription;
						oModel.GradeCode = objProduct.ProductGrade;
						oModel.ProductPackage = objProduct.ProductPackage;
						oModel.ProductExport = objProduct.ProductExport;
						oModel.ProductSpeciesCode = objProduct.SpeciesCode;
						oModel.ProductPrice = objProduct.ProductPrice;
						oModel.ProductTraceble = objProduct.ProductTraceble;
						oModel.SupplyAsTraceable = objProduct.SupplyAsTraceable;
						oModel.ProductTypeID = objProduct.ProductTypeID;
						oModel.HasSerialNo = true;
					}
					else return null;
				}
				else return null;
			}
			catch (Exception ex)
			{
				App.Database.AddLogs(ex);
				return null;
			}
			return oModel;
		}

		/// <summary>
		/// Treats the scan as a GS1-128 logistics label and matches the product on its
		/// GTINContained value. Quantity comes from the label when present and is 1 otherwise, and
		/// weight is always 0. Returns null when GetEAN128 fails or no product is found.
		/// </summary>
		private static ProductBarcodeEntity ParseSSCC(string strBarcode)
		{
			ProductBarcodeEntity oModel = null;
			try
			{
				strBarcode = BarcodeCleaner.Clean(strBarcode);

				EAN128 oModelParser = GetEAN128(strBarcode);
				if (oModelParser != null)
				{
					string strEANBarcode = oModelParser.GTINContained;
					Product objProduct = App.Database.GetProduct(strEANBarcode, true);
					if (objProduct == null && !strEANBarcode.IsEmpty())
					{
						// Retries with twelve characters starting at the second, e.g.
						// 10012345678905 becomes 001234567890. A value shorter than 13 characters
						// makes this throw, which is logged and gives null.
						objProduct = App.Database.GetProduct(strEANBarcode.Substring(1, 12), true);
					}
					if (objProduct != null)
					{
						oModel = new ProductBarcodeEntity();
						oModel.FullBarcode = strBarcode;
						oModel.ProductCode = objProduct.ProductCode;
						oModel.ProductEANBarcode = objProduct.ProductEANBarcode;
						oModel.ProductDescription = objProduct.ProductDescription;
						if (oModelParser.HasQuantity)
						{
							oModel.ProductQty = oModelParser.Quantity.Value;
						}
						else oModel.ProductQty = 1;
						oModel.ProductWeight = 0;
						oModel.IsPallet = false;
						oModel.ProductFixedWeight = objProduct.ProductFixWeight;
						oModel.ProductMinWeight = objProduct.ProductMinWeight;
						oModel.PiecesDependant = objProduct.ProductPiecesDependent;
						oModel.Pieces = objProduct.ProductPieces;
						oModel.ProductWeightBase = objProduct.ProductWeightBase;
						oModel.ProductCategoryDescription = objProduct.ProductCategoryDescription;
						oModel.GradeCode = objProduct.ProductGrade;
						oModel.ProductPackage = objProduct.ProductPackage;
						oModel.ProductExport = objProduct.ProductExport;
						oModel.ProductSpeciesCode = objProduct.SpeciesCode;
						oModel.ProductPrice = objProduct.ProductPrice;
						oModel.ProductTraceble = objProduct.ProductTraceble;
						oModel.SupplyAsTraceable = objProduct.SupplyAsTraceable;
						oModel.ProductTypeID = objProduct.ProductTypeID;
						oModel.HasSerialNo = false;
					}
					else return null;
				}
			}
			catch (Exception ex)
			{
				App.Database.AddLogs(ex);
				return null;
			}
			return oModel;
		}

		/// <summary>
		/// Runs the format parsers in a fixed order and returns the first match, so reordering them
		/// changes which reading of an ambiguous scan wins; a scan that matches a product code
		/// directly never reaches the GS1 or custom parsers. If none matches it always throws, so
		/// callers get an entity or an exception, never null.
		/// </summary>
		public static ProductBarcodeEntity ParseBarcode(string strBarcode, string strSymbolName, bool blnCleanBarcode = true)
		{
			// Clears any application identifier length override so that parsing starts from the
			// default GS1 definitions.
			GS1ApplicationIdentifier.ResetAICodes();
			ProductBarcodeEntity oModel;
			string strTrimmedBarcode = strBarcode.Trim();
			oModel = ParseProductCode(strTrimmedBarcode);
			if (oModel != null) return oModel;

			oModel = ParseShortBarcode(strTrimmedBarcode, strSymbolName);
			if (oModel != null) return oModel;

			oModel = ParsePalletBarcode(strTrimmedBarcode);
			if (oModel != null) return oModel;

			oModel = ParseSSCC(strTrimmedBarcode);
			if (oModel != null) return oModel;

			oModel = ParseGS1128Code(strTrimmedBarcode);
			if (oModel != null) return oModel;

			oModel = ParseCustomCode(strTrimmedBarcode);
			if (oModel != null) return oModel;

			oModel = ParseCustomCode2(strTrimmedBarcode);
			if (oModel != null) return oModel;

			if (oModel == null)
			{
				// The message shows ValueBarcodeWOCheckDigit when the raw scan parses as GS1-128
				// with a GTIN, and the raw scan otherwise. A parse failure here, including a null
				// parser, is only logged.
				string strEAN13 = strBarcode;
				try
				{
					EAN128 oModelParser = GetEAN128(strBarcode);
					if (oModelParser.HasGTIN)
						strEAN13 = oModelParser.ValueBarcodeWOCheckDigit;
				}
				catch (Exception ex)
				{
					App.Database.AddLogs(ex);
				}
				// ParseShortBarcode has already run for this scan, since every parser before this
				// point returned null. Price-embedded codes get an alert instead of the offer to
				// associate the barcode with a product.
				if (m_blnIsPriceEmbedded)
				{
					throw new AlertException("Product (" + strEAN13 + ") could not be found on your system. Barcode is a Price Embedded and cannot be associated. Please append the barcodes customer code to the Cust Code field for the intended product and Download Data afterwards!");
				}
				else
					throw new ProductNotFoundException("Product (" + strEAN13 + ") could not be found on your system, would you like to associate the barcode to a product?");
			}
			return oModel;
		}

		/// <summary>
		/// Reads a carcass label, which after cleaning must be 16 characters or at least 46 and
		/// must be scanned as GS1-128. Unlike the product parsers it throws instead of returning
		/// null: AlertException for a bad label, ProductNotFoundException for an unknown GTIN.
		/// </summary>
		public static CarcassBarcodeEntity ParseCarcassBarcode(string strBarcode, string strSymbolName, string strBatchSastekBarcodeWeightLoss = "2.7")
		{
			CarcassBarcodeEntity oModel = null;
			strBarcode = BarcodeCleaner.Clean(strBarcode);
			int intBarcodeLength = strBarcode.Trim().Length;
			if (intBarcodeLength >= 46 || intBarcodeLength == 16)
			{
				if (strSymbolName == "GS1-128")
				{
					EAN128 oModelParser = GetEAN128(strBarcode);
					if (oModelParser != null)
					{
						oModel = new CarcassBarcodeEntity();
						oModel.FullBarcode = strBarcode;
						oModel.CarcassEANBarcode = oModelParser.ValueBarcodeWOCheckDigit;
						// Without a production date on the label, the carcass is dated with the
						// current time.
						oModel.CarcassDate = oModelParser.HasProductionDate ? oModelParser.ValueProductionDate : DateTime.Now;
						oModel.CarcassWeight = oModelParser.ValueNetWeight;

						if (oModelParser.HasSerialNo)
						{
							oModel.CarcassKillNumber = oModelParser.SerialNo.Trim();
							// Serials longer than 10 characters are cut to their first 10 for the
							// kill number.
							if (oModel.CarcassKillNumber.Length > 10)
								oModel.CarcassKillNumber = oModel.CarcassKillNumber.Substring(0, 10);
						}
					}
					else
					{
						throw new AlertException("Invalid Barcode!");
					}
					// The product is matched on the GTIN value exactly, with no fallback lookups.
					Product objProduct = App.Database.GetProduct(oModel.CarcassEANBarcode, true);
					if (objProduct == null)
					{
						throw new ProductNotFoundException("Product (" + oModel.CarcassEANBarcode + ") could not be found on your system, would you like to associate the barcode to a product?");
					}
					else
					{
						oModel.CarcassProductCode = objProduct.ProductCode;
						oModel.GradeCode = objProduct.ProductGrade;
					}
				}
				else
				{
					throw new AlertException("Invalid Barcode, please scan a valid GS1 128 Barcode!");
				}
			}
			else throw new AlertException("Invalid Barcode, please scan a valid GTIN Barcode!");
			return oModel;
		}

		/// <summary>
		/// Extracts a serial number from a scan. A 22- or 27-character custom label that starts
		/// with neither 00 nor 01 gives the whole label through its parser. A label starting with
		/// 01 gives the GS1 serial, or an empty string if there is none. Anything else, including a
		/// 00 prefix, returns the cleaned scan itself.
		/// </summary>
		public static string GetSerialNo(string strBarcode)
		{
			strBarcode = BarcodeCleaner.Clean(strBarcode);

			string strSerialNo = "";
			int intBarcodeLength = strBarcode.Trim().Length;
			if (!strBarcode.StartsWith("00") && !strBarcode.StartsWith("01") && intBarcodeLength == 22)
			{
				CustomParser oModelParser = new CustomParser(strBarcode);
				strSerialNo = oModelParser.SerialNo;
			}
			else if (!strBarcode.StartsWith("00") && !strBarcode.StartsWith("01") && intBarcodeLength == 27)
			{
				CustomParser2 oModelParser = new CustomParser2(strBarcode);
				strSerialNo = oModelParser.SerialNo;
			}
			else if (strBarcode.StartsWith("01"))
			{
				EAN128 oModelParser = GetEAN128(strBarcode);
				if (oModelParser != null && oModelParser.HasSerialNo)
					strSerialNo = oModelParser.SerialNo;
			}
			else strSerialNo = strBarcode;
			return strSerialNo;
		}

		/// <summary>
		/// Builds an EAN128 parser for the scan and returns null instead of throwing when it
		/// cannot. If the first attempt fails and OverrideAIVariableLength is set, it retries once
		/// with application identifier 37 fixed to four characters.
		/// </summary>
		public static EAN128 GetEAN128(string strBarcode)
		{
			EAN128 oModelParser = null;
			try
			{
				oModelParser = new EAN128(strBarcode, false);
			}
			catch (Exception)
			{
				if (AppSettings.Instance.OverrideAIVariableLength)
				{
					try
					{
						GS1ApplicationIdentifier.OverrideAICode("37", 4);
						oModelParser = new EAN128(strBarcode, false);
					}
					catch (Exception) { }
					finally
					{
						// The override is global parser state, so it is reset even when the retry
						// fails, which keeps later parses on the default definitions.
						GS1ApplicationIdentifier.ResetAICodes();
					}
				}
			}
			return oModelParser;
		}

		public BarcodeHelper()
		{

		}
	}
}
