/*
 * Exercises the carton and packet members of ProductBarcodeEntity and the SMSOrder lookups against
 * the PCS and SMS databases that DataFixture builds. Each test builds its own rows. NewCode gives
 * a product code made from the clock. AddTransaction inserts a TRANSACTION row, either a carton or
 * a loose packet, and returns its ID. AddPacket links a packet's transaction to a carton in
 * CartonDetails. The tests then call the entity methods on a connection they opened themselves,
 * sometimes inside a SqlTransaction they commit, and read the outcome back through
 * DBSQLTransaction or Scalar.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Models;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The carton/packet members of ProductBarcodeEntity the carton screens call (order picking,
	/// sub-operations, carton re-assembly, pallet build / stock transfer / product location) and
	/// the SMSOrder lookups of the fulfilled orders and order picking screens, against the SQL
	/// Server stand-in.
	/// </summary>
	[Collection("Data")]
	public class CartonTests
	{
		readonly DataFixture m_dfFixture;

		public CartonTests(DataFixture dfFixture)
		{
			m_dfFixture = dfFixture;
		}

		/// <summary>
		/// The connection is returned already open, and the caller owns and disposes it.
		/// </summary>
		static SqlConnection Open(string strConnection)
		{
			SqlConnection scConnection = new SqlConnection(strConnection);
			scConnection.Open();
			return scConnection;
		}

		/// <summary>
		/// Ticks modulo 100000000 keep the suffix to at most eight digits, so runs against the same
		/// database rarely share a code; two calls within the same tick return the same code.
		/// </summary>
		static string NewCode(string strPrefix) => strPrefix + DateTime.UtcNow.Ticks % 100000000;

		/// <summary>
		/// Returns the new fldTransactionID, which the tests use as the serial number. Every row
		/// has the same EAN and expiry and starts unsold. dtDate falls back to one fixed time, and
		/// the oldest-barcodes test passes successive days to control age.
		/// </summary>
		static long AddTransaction(SqlConnection scConnection, string strCode, int intPieces, decimal decWeight, bool blnCarton, string strExternal = "", DateTime? dtDate = null)
		{
			return Convert.ToInt64(DBSQLGeneral.Insert(scConnection, "TRANSACTION",
				new SqlParameter("@fldProductCode", strCode),
				new SqlParameter("@fldProductEAN", 9312345000017L),
				new SqlParameter("@fldTransactionNetWeight", decWeight),
				new SqlParameter("@fldTransactionDateTime", dtDate ?? new DateTime(2026, 12, 1, 8, 0, 0)),
				new SqlParameter("@fldTransactionExpiryDate", new DateTime(2026, 12, 31)),
				new SqlParameter("@fldTransactionPieces", intPieces),
				new SqlParameter("@fldTransactionSold", false),
				new SqlParameter("@fldTransactionCarton", blnCarton),
				new SqlParameter("@fldExternalSerial", strExternal),
				new SqlParameter("@fldTransactionCustomer", ""),
				new SqlParameter("@fldTrasnactionNote", "")));
		}

		/// <summary>
		/// The packet's own quantity and weight are recorded as the carton's current figures for
		/// that packet; PaketID is the table's column name as spelled.
		/// </summary>
		static void AddPacket(SqlConnection scConnection, long lngCartonID, long lngPacketID, string strCode, int intQty, decimal decWeight)
		{
			DBSQLGeneral.Insert(scConnection, "CartonDetails",
				new SqlParameter("@CartonID", lngCartonID),
				new SqlParameter("@PaketID", lngPacketID),
				new SqlParameter("@ProductCode", strCode),
				new SqlParameter("@CartonCurrentQuantity", intQty),
				new SqlParameter("@CartonCurrentWeight", decWeight));
		}

		static object Scalar(SqlConnection scConnection, string strSql, long lngID)
		{
			using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
			{
				scCommand.Parameters.Add(new SqlParameter("@ID", lngID));
				return scCommand.ExecuteScalar();
			}
		}

		[Fact]
		public async Task PickingACartonOfPackets_TakesThePacketTotals_SellsItsPackets_AndABagIsNoCarton()
		{
			string strCode = NewCode("PKT");
			using (SqlConnection scConnection = Open(m_dfFixture.PcsConnection))
			{
				// The carton row itself says 1 piece and 10 kg. Its packets hold 2 + 3 = 5 pieces
				// and 4 + 5.5 = 9.5 kg, and the test expects those totals to replace the carton's
				// figures.
				long lngCarton = AddTransaction(scConnection, strCode, 1, 10m, true);
				long lngBag1 = AddTransaction(scConnection, strCode, 2, 4m, false);
				long lngBag2 = AddTransaction(scConnection, strCode, 3, 5.5m, false);
				AddPacket(scConnection, lngCarton, lngBag1, strCode, 2, 4m);
				AddPacket(scConnection, lngCarton, lngBag2, strCode, 3, 5.5m);

				ProductBarcodeEntity pbeCarton = new ProductBarcodeEntity { ProductCode = strCode, ProductSerialNo = lngCarton.ToString(), ProductQty = 1, ProductWeight = 10m };
				await pbeCarton.GetPacketQtyWgt(scConnection, false);

				Assert.True(pbeCarton.IsCarton);
				Assert.True(pbeCarton.HasPackets);
				Assert.Equal(5m, pbeCarton.ProductQty);
				Assert.Equal(9.5m, pbeCarton.ProductWeight);

				// Both packets are sold, so 2 is returned. The customer text and order ID 77 are
				// written to each bag's transaction, checked here on the second bag.
				Assert.Equal(2, await pbeCarton.SellCartonsPackets(scConnection, "CUSTOMER " + strCode, "Order", 1, 77));
				Transaction tBag = DBSQLTransaction.GetTransactionByID(scConnection, lngBag2);
				Assert.True(tBag.TransactionSold);
				Assert.Equal("CUSTOMER " + strCode, tBag.TransactionCustomer);
				Assert.Equal(77, tBag.TransactionOrderID);

				// A bag scanned on its own is a packet, which order picking refuses as "not a carton".
				ProductBarcodeEntity pbeBag = new ProductBarcodeEntity { ProductCode = strCode, ProductSerialNo = lngBag1.ToString() };
				await pbeBag.GetPacketQtyWgt(scConnection, true);
				Assert.False(pbeBag.IsCarton);
				Assert.True(pbeBag.HasPackets);
				// A bag reports the carton it sits in through Packet.CartonID.
				Assert.Equal(lngCarton, pbeBag.Packet.CartonID);

				// A serial whose carton flag was never set is no carton either.
				long lngLoose = AddTransaction(scConnection, strCode, 1, 2m, false);
				// NULL in fldTransactionCarton, rather than false, is the case under test.
				Scalar(scConnection, "UPDATE [TRANSACTION] SET [fldTransactionCarton] = NULL WHERE [fldTransactionID] = @ID", lngLoose);
				ProductBarcodeEntity pbeLoose = new ProductBarcodeEntity { ProductCode = strCode, ProductSerialNo = lngLoose.ToString() };
				await pbeLoose.GetPacketQtyWgt(scConnection, true);
				Assert.False(pbeLoose.IsCarton);
			}
		}

		[Fact]
		public async Task SubOp_SendsTheCartonsPackets_AndRecallReadsAndReturnsThem()
		{
			string strCode = NewCode("SUB");
			using (SqlConnection scConnection = Open(m_dfFixture.PcsConnection))
			{
				long lngCarton = AddTransaction(scConnection, strCode, 1, 10m, true);
				long lngBag1 = AddTransaction(scConnection, strCode, 2, 4m, false);
				long lngBag2 = AddTransaction(scConnection, strCode, 1, 3m, false);
				AddPacket(scConnection, lngCarton, lngBag1, strCode, 2, 4m);
				AddPacket(scConnection, lngCarton, lngBag2, strCode, 1, 3m);
				ProductBarcodeEntity pbeCarton = new ProductBarcodeEntity { ProductCode = strCode, ProductSerialNo = lngCarton.ToString() };

				using (SqlTransaction stTransaction = scConnection.BeginTransaction())
				{
					// The call runs inside the caller's transaction, so its changes last only once
					// Commit runs; 2 is the number of packets sent.
					Assert.Equal(2, await pbeCarton.SubOpCartonsPackets(scConnection, stTransaction, 12, "BONING"));
					stTransaction.Commit();
				}
				// The sub-operation name is recorded in the packets' customer field.
				Assert.Equal("BONING", DBSQLTransaction.GetTransactionByID(scConnection, lngBag1).TransactionCustomer);

				await pbeCarton.GetSubOpPacketQtyWgt(scConnection);
				// 3 pieces and 7 kg are the packet totals, 2 + 1 and 4 + 3, not the carton's own 1
				// and 10.
				Assert.Equal(3m, pbeCarton.ProductQty);
				Assert.Equal(7m, pbeCarton.ProductWeight);

				using (SqlTransaction stTransaction = scConnection.BeginTransaction())
				{
					Assert.Equal(2, await pbeCarton.RecallSubOpCartonsPackets(scConnection, stTransaction));
					stTransaction.Commit();
				}
				// The recall returned both packets and marked them unsold again, checked here on
				// the second bag.
				Assert.False(DBSQLTransaction.GetTransactionByID(scConnection, lngBag2).TransactionSold);
			}
		}

		[Fact]
		public async Task ReAssembly_SearchFindsTheCarton_AndANewCartonTakesTheScannedBag()
		{
			string strCode = NewCode("RAS");
			using (SqlConnection scConnection = Open(m_dfFixture.PcsConnection))
			{
				// Gives the code a product row carrying the same EAN as the transactions below.
				DBSQLGeneral.Insert(scConnection, "PRODUCT",
					new SqlParameter("@fldProductCode", strCode),
					new SqlParameter("@fldProductEANBarcode", "9312345000017"),
					new SqlParameter("@fldProductDescription", "Test " + strCode),
					new SqlParameter("@fldProductGrade", "A"),
					new SqlParameter("@fldProductPackage", "CTN"),
					new SqlParameter("@fldProductFrozen", false),
					new SqlParameter("@fldProductPieces", 1),
					new SqlParameter("@fldProductExport", false),
					new SqlParameter("@fldProductPiecesDependent", false),
					new SqlParameter("@fldProductPrice", 10m));
				// The old carton has 5 pieces, 9 kg and external serial "LBL" plus the code, which
				// the search below uses.
				long lngOld = AddTransaction(scConnection, strCode, 5, 9m, true, "LBL" + strCode);
				long lngBag = AddTransaction(scConnection, strCode, 2, 4m, false);
				AddPacket(scConnection, lngOld, lngBag, strCode, 2, 4m);

				// Search by the carton's label: one carton, read with its packet.
				List<ProductBarcodeEntity> lstFound = await ProductBarcodeEntity.FindTransactionBySerial("LBL" + strCode);
				ProductBarcodeEntity pbeOld = Assert.Single(lstFound);
				Assert.Equal(lngOld.ToString(), pbeOld.ProductSerialNo);
				// OriginalQty keeps the carton's own 5 pieces.
				Assert.Equal(5m, pbeOld.OriginalQty);
				Assert.Single(pbeOld.Packets);

				// A new carton, then the bag scanned into it (as CartonReAssemblyPageModel.AddPacket does).
				ProductBarcodeEntity pbeNew = await ProductBarcodeEntity.NewCarton(strCode, "9312345000017");
				// The new carton is a fresh transaction, so its serial is larger than the bag's
				// earlier ID, and it starts at 0 pieces.
				Assert.True(pbeNew.SerialNo > lngBag);
				Assert.Equal(0m, pbeNew.ProductQty);

				ProductBarcodeEntity pbeBag = new ProductBarcodeEntity { ProductCode = strCode, ProductSerialNo = lngBag.ToString(), FullBarcode = lngBag.ToString() };
				// FindTransaction loads the bag by its serial and fills Packet, which is then
				// added to the new carton.
				await pbeBag.FindTransaction();
				Assert.False(pbeBag.IsCarton);
				pbeNew.Packets.Add(pbeBag.Packet);
				pbeNew.ReAssembleCarton(pbeBag);
				await pbeNew.AssembleCarton();

				// The new carton now holds exactly the bag's 2 pieces and 4 kg on its own
				// transaction.
				Transaction tNew = DBSQLTransaction.GetTransactionByID(scConnection, pbeNew.SerialNo);
				Assert.Equal(2, tNew.TransactionPieces);
				Assert.Equal(4m, tNew.TransactionNetWeight);
				// The bag's CartonDetails row now names the new carton instead of the old one.
				Assert.Equal(pbeNew.SerialNo, Convert.ToInt64(Scalar(scConnection, "SELECT [CartonID] FROM [CartonDetails] WHERE [PaketID] = @ID;", lngBag)));
				Assert.Equal(4m, Convert.ToDecimal(Scalar(scConnection, "SELECT [CartonTotalWeight] FROM [CartonDetails] WHERE [PaketID] = @ID;", lngBag)));
			}
		}

		[Fact]
		public async Task GetOldestBarcodes_GivesTheOldestUnsoldCartonsAtTheLocation_AsManyAsAsked()
		{
			string strCode = NewCode("OLD");
			using (SqlConnection scConnection = Open(m_dfFixture.PcsConnection))
			{
				// A location number drawn from the clock, at least 1000, so earlier runs' rows are
				// unlikely to be there.
				long lngLocation = DateTime.UtcNow.Ticks % 1000000 + 1000;
				List<long> lstIDs = new List<long>();
				// Four cartons one day apart, oldest first, weighing 2, 3, 4 and 5 kg. The fourth
				// goes to the next location, so only three sit at lngLocation.
				for (int i = 0; i < 4; i++)
				{
					long lngID = AddTransaction(scConnection, strCode, 1, 2m + i, true, "", new DateTime(2026, 12, 1 + i));
					lstIDs.Add(lngID);
					DBSQLGeneral.Insert(scConnection, "TransactionAdditional",
						new SqlParameter("@fldTransactionID", lngID),
						new SqlParameter("@fldPalletLocationID", i == 3 ? lngLocation + 1 : lngLocation));
				}

				// ProductQty is how many barcodes to return: 2 here, 5 later.
				ProductBarcodeEntity pbeProduct = new ProductBarcodeEntity { ProductCode = strCode, ProductDescription = "Test", ProductQty = 2 };
				List<ProductBarcodeEntity> lstOldest = await pbeProduct.GetOldestBarcodesAsync(scConnection, lngLocation);

				// The two oldest cartons at the location are the first and second inserted.
				Assert.Equal(new[] { lstIDs[0], lstIDs[1] }, lstOldest.Select(b => b.SerialNo));
				// The second carton weighs 2 + 1 = 3 kg; no product row exists for this code, so
				// "Test" comes from the entity.
				Assert.Equal(3m, lstOldest[1].ProductWeight);
				Assert.Equal("Test", lstOldest[1].ProductDescription);
				Assert.Equal(new DateTime(2026, 12, 31), lstOldest[1].TransactionExpiryDate);

				pbeProduct.ProductQty = 5;
				// Asking for 5 still gives 3, because the fourth carton sits at another location.
				Assert.Equal(3, pbeProduct.GetOldestBarcodes(scConnection, lngLocation).Count);
			}
		}

		[Fact]
		public async Task OrderLookups_ByIDAndCheckoutDates_AndTheCartonCountSummedFromTheLines()
		{
			using (SqlConnection scConnection = Open(m_dfFixture.SmsConnection))
			{
				// The day is offset by the clock, so separate runs query separate checkout
				// windows.
				DateTime dtDay = new DateTime(2030, 1, 1).AddDays(DateTime.UtcNow.Ticks % 3000);
				int intInRange = AddOrder(scConnection, "IN", dtDay.AddHours(15));
				// The second order checks out two days later, outside the range queried below.
				int intLater = AddOrder(scConnection, "LATER", dtDay.AddDays(2));
				// Two lines with carton counts 2 and 5 go on the in-range order; ProductID simply
				// reuses the count.
				foreach (int intCount in new[] { 2, 5 })
					DBSQLGeneral.Insert(scConnection, "OrdersDetails",
						new SqlParameter("@OrderID", intInRange),
						new SqlParameter("@ProductID", intCount),
						new SqlParameter("@ItemQuantity", 1m),
						new SqlParameter("@OrdersDetailCartonCount", intCount));

				// The range runs from 10:00 that day to midnight after it, so only the 15:00 order
				// falls inside.
				List<SMSOrder> lstOrders = await SMSOrder.GetAllOrders(scConnection, dtDay.AddHours(10), dtDay.AddDays(1));
				Assert.Equal(new[] { intInRange }, lstOrders.Select(o => o.OrderID));

				SMSOrder soOrder = await SMSOrder.GetOrder(m_dfFixture.SmsConnection, intLater);
				Assert.Equal("LATER", soOrder.OrderNo);
				// An ID that does not exist gives null.
				Assert.Null(await SMSOrder.GetOrder(m_dfFixture.SmsConnection, -5));

				SMSOrder soPicked = lstOrders[0];
				// The lines sum to 2 + 5 = 7, which is set on the order object and written to
				// Orders over the 1 that AddOrder stored.
				SMSOrder.SumCartonCount(m_dfFixture.SmsConnection, new List<SMSOrder> { soPicked });
				Assert.Equal(7, soPicked.OrderCartonCount);
				Assert.Equal(7, Convert.ToInt32(Scalar(scConnection, "SELECT [OrderCartonCount] FROM [Orders] WHERE [OrderID] = @ID;", intInRange)));
			}
		}

		/// <summary>
		/// Every order is inactive with carton count 1, and its ordered date is the day of its
		/// checkout time.
		/// </summary>
		static int AddOrder(SqlConnection scConnection, string strOrderNo, DateTime dtCheckout)
		{
			return Convert.ToInt32(DBSQLGeneral.Insert(scConnection, "Orders",
				new SqlParameter("@OrderNo", strOrderNo),
				new SqlParameter("@OrderedDate", dtCheckout.Date),
				new SqlParameter("@OrderCheckoutDate", dtCheckout),
				new SqlParameter("@OrderInactive", true),
				new SqlParameter("@OrderCartonCount", 1)));
		}
	}
}
