/*
 * Tests EAN128, which builds and parses GS1-128 data as AI and value pairs, and the product lookup
 * of BarcodeSearcher. A label is compiled, parsed back and compiled again. The parser is also fed
 * unknown AIs, stray separators, short or bad dates and a per-AI length override, which is shared
 * static state and must be reset. The searcher is checked on price-embedded codes, plain EANs, and
 * codes without their check digit or with a leading zero.
 */
using System;
using Valtatia.Barcoding.Parsing;
using Valtatia.Barcoding.Searching;
using Xunit;

namespace Valtatia.Barcoding.Tests
{
	public class EAN128Tests
	{
		#region Constants

		private const char GS = (char)29;

		#endregion

		#region Tests

		[Fact]
		public void BuiltLabelParsesBackToTheSameFields()
		{
			EAN128 label = new EAN128
			{
				GTIN = "09506000134352",
				NetWeight = 12.345m,
				BatchNumber = "LOT42",
				UseBy = new DateTime(2026, 3, 31)
			};

			string compiled = label.Compile();
			// "]C1" is the GS1-128 symbology identifier a scanner may put first, and the parser is
			// expected to accept it.
			EAN128 parsed = new EAN128("]C1" + compiled);

			// The weight 12.345 goes out under AI 3103, whose last digit gives three decimals, so
			// it is written as 012345 in six digits. GS ends the variable-length batch number
			// because another field follows it.
			Assert.Equal("0109506000134352" + "10LOT42" + GS + "17260331" + "3103012345", compiled);
			Assert.Equal("09506000134352", parsed.GTIN);
			Assert.Equal(12.345m, parsed.NetWeight);
			Assert.Equal("LOT42", parsed.BatchNumber);
			Assert.Equal(new DateTime(2026, 3, 31), parsed.UseBy);
			Assert.Equal(compiled, parsed.Compile());
			Assert.Equal("(01)09506000134352 (10)LOT42 (17)260331 (3103)012345", parsed.ToHumanReadable());
		}

		[Fact]
		public void UnknownAIIsSkippedAndTheFollowingFieldsAreRead()
		{
			EAN128 parsed = new EAN128("0109506000134352" + "88AB" + GS + "10LOT1");

			Assert.Equal("09506000134352", parsed.GTIN);
			Assert.Equal("LOT1", parsed.BatchNumber);
		}

		[Fact]
		public void SeparatorAfterFixedFieldIsSkipped()
		{
			EAN128 parsed = new EAN128("0109506000134352" + GS + "10LOT1");

			Assert.Equal("09506000134352", parsed.GTIN);
			Assert.Equal("LOT1", parsed.BatchNumber);
		}

		[Fact]
		public void ShortOrBadDateField()
		{
			// A fixed-length date cut short cannot be read, even when bad data is to be ignored.
			Assert.ThrowsAny<ArgumentException>(() => new EAN128("0109506000134352" + "172603", true));
			// Letters where the date belongs throw, or leave the date empty when ignored.
			Assert.Throws<FormatException>(() => new EAN128("17AB0331"));
			Assert.False(new EAN128("17AB0331", true).HasUseBy);
		}

		[Fact]
		public void OverriddenAILengthHoldsUntilReset()
		{
			// 005 reads AI 37 as four fixed digits while parsing its labels.
			GS1ApplicationIdentifier.OverrideAICode("37", 4);
			try
			{
				// With the override, "0012" is the quantity 12 and "10LOT7" is read as the next
				// field.
				Assert.Equal(12, new EAN128("37001210LOT7").Quantity);
			}
			finally
			{
				// Reset in finally, because otherwise the override would stay in force for every
				// later parse.
				GS1ApplicationIdentifier.ResetAICodes();
			}
			Assert.Null(new EAN128("37001210LOT7", true).BatchNumber);
		}

		[Fact]
		public void PriceJustUnderAWholeUnitIsWrittenAsTheNextUnit()
		{
			EAN128 label = new EAN128 { GTIN = "09506000134352", PricePerUnit = 12.999m };

			string compiled = label.Compile();

			// The six digits after AI 8005 hold the price in hundredths, so 12.999 becomes 13.00
			// and is written 001300.
			Assert.Equal("0109506000134352" + "8005001300", compiled);
			Assert.Equal(13.00m, new EAN128(compiled).PricePerUnit);
		}

		#endregion
	}

	public class BarcodeSearcherTests
	{
		#region Tests

		[Fact]
		public void PriceEmbeddedBarcodeFindsItsProductAndPrice()
		{
			BarcodeSearcher searcher = new BarcodeSearcher();
			searcher.AddBarcode("MINCE", "2112345");

			// Trace: the registered prefix 2112345, then 01250 read as 12.50, then the check digit
			// 7.
			BarcodeDecodeResult result = searcher.Decode("2112345012507");

			Assert.Equal("MINCE", result.ProductCode);
			Assert.Equal(12.50m, result.Price);
		}

		[Fact]
		public void PlainEanIsNotReadAsPriceEmbedded()
		{
			BarcodeSearcher searcher = new BarcodeSearcher();
			searcher.AddBarcode("SHORT", "4006381");
			searcher.AddBarcode("TIN", "4006381333931");

			Assert.Null(searcher.DecodeVariableMeasureBarcode("4006381333931"));
			BarcodeDecodeResult result = searcher.Decode("4006381333931");
			Assert.Equal("TIN", result.ProductCode);
			Assert.Null(result.Price);
		}

		[Fact]
		public void BarcodeFoundWithoutCheckDigitOrIndicator()
		{
			BarcodeSearcher searcher = new BarcodeSearcher();
			searcher.AddBarcode("TIN", "9506000134352");

			Assert.Equal("TIN", searcher.FindProductByBarcode("950600013435"));
			Assert.Equal("TIN", searcher.FindProductByBarcode("09506000134352"));
			Assert.Null(searcher.FindProductByBarcode("1234567890128"));
		}

		#endregion
	}
}
