/*
 * Tests the local cache behind App.Database and the GS1-128 parser that looks products up in it.
 * Tests that need products first call LoadProductsAsync, which empties the product table and
 * inserts two known products, so no test depends on rows an earlier test left. The config test
 * clears and refills the config table in the same way. The Cache collection makes xUnit run these
 * tests one after another while they share App.Database.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Models;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The local SQLite cache (App.Database) and the barcode parsing that reads it.
	/// </summary>
	[Collection("Cache")]
	public class CacheTests
	{
		/// <summary>
		/// Deleting before inserting leaves exactly these two products in the table. LAMBLEG is the
		/// product the carton barcode test expects its GTIN to resolve to.
		/// </summary>
		static async Task LoadProductsAsync()
		{
			await App.Database.DeleteAllProducts();
			await App.Database.InsertProducts(new List<Product>
			{
				new Product { ProductCode = "LAMBLEG", ProductEANBarcode = "950600013435", ProductDescription = "Lamb leg", ProductCustCode = "L1", ProductTraceble = true, ProductPieces = 1 },
				new Product { ProductCode = "MINCE", ProductEANBarcode = "9300000000012", ProductDescription = "Mince 1kg", ProductCustCode = "M1", ProductFixWeight = 1m }
			});
		}

		[Fact]
		public async Task Products_AreFoundByCodeInAnyCaseAndByEAN()
		{
			await LoadProductsAsync();

			// A lower-case code still finds the product stored as LAMBLEG.
			Assert.Equal("Lamb leg", App.Database.GetProduct("lambleg", true).ProductDescription);
			// The same argument also accepts an EAN and returns the product carrying that barcode.
			Assert.Equal("MINCE", App.Database.GetProduct("9300000000012", true).ProductCode);
			// An unknown value gives null rather than throwing.
			Assert.Null(App.Database.GetProduct("NOSUCH", true));
		}

		[Fact]
		public async Task Config_IsReadByKeyInAnyCase_WithDefaultsForMissingKeys()
		{
			await App.Database.DeleteAllConfig();
			await App.Database.InsertConfigs(new List<Config>
			{
				new Config { ConfigKey = "PCSMobileMenuTabMain", ConfigValue = "A,B", ConfigDescription = "Menu" },
				new Config { ConfigKey = "UseBatch", ConfigValue = "True" }
			});

			// A lower-case key finds the config stored in mixed case.
			Assert.Equal("A,B", App.Database.GetConfig("pcsmobilemenutabmain").ConfigValue);
			// The stored text True overrides the false default.
			Assert.True(App.Database.GetConfigBoolean("USEBATCH", false));
			// The key is absent, so this true comes from the default and not from the table.
			Assert.True(App.Database.GetConfigBoolean("Missing", true));
			Assert.Equal("x", App.Database.GetConfigValue("Missing", "x"));
		}

		[Fact]
		public async Task GS1CartonBarcode_GivesProductWeightAndSerial()
		{
			await LoadProductsAsync();

			// (01) GTIN 09506000134352, (3103) net weight 12.345 kg, (21) serial 000123.
			ProductBarcodeEntity pbeBarcode = BarcodeHelper.ParseGS1128Code("0109506000134352310301234521000123");

			Assert.NotNull(pbeBarcode);
			Assert.Equal("LAMBLEG", pbeBarcode.ProductCode);
			Assert.Equal(12.345m, pbeBarcode.ProductWeight);
			Assert.True(pbeBarcode.HasNetWeight);
			Assert.True(pbeBarcode.HasSerialNo);
			// Leading zeros are dropped from the serial text (000123 becomes 123), and SerialNo
			// holds the same value as a number.
			Assert.Equal("123", pbeBarcode.ProductSerialNo);
			Assert.Equal(123L, pbeBarcode.SerialNo);
			// The code carries no count, and the test expects a quantity of 1.
			Assert.Equal(1m, pbeBarcode.ProductQty);
		}

		[Fact]
		public async Task GS1Barcode_OfUnknownProduct_GivesNothing()
		{
			await LoadProductsAsync();

			// A well-formed barcode whose GTIN matches neither cached product yields null, not a
			// partly filled entity.
			Assert.Null(BarcodeHelper.ParseGS1128Code("0109300000999998310300100021000001"));
		}
	}
}
