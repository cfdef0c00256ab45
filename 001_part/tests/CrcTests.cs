/*
 * Checks CRC against the check values of the ASCII string "123456789", fed one byte at a time
 * through crcNext. A CRC keeps its running value between calls, so each test starts from a new
 * object or from Init, and the file and stream methods must give the same CRC-32 value.
 */
using System.IO;
using System.Text;
using Xunit;

public class CrcTests
{
	#region Helpers

	private static uint Compute(CRC crc, string text)
	{
		foreach (byte b in Encoding.ASCII.GetBytes(text))
			crc.crcNext(b);
		return crc.crc;
	}

	#endregion

	#region Tests

	[Theory]
	[InlineData(CRC.CRCalgorithm.CRC32, 0xCBF43926u)]
	[InlineData(CRC.CRCalgorithm.CRC16_standart, 0xBB3Du)]
	[InlineData(CRC.CRCalgorithm.CRC_CCITT, 0xE5CCu)]
	public void KnownStringGivesCatalogueCheckValue(CRC.CRCalgorithm algorithm, uint expected)
	{
		Assert.Equal(expected, Compute(new CRC(algorithm), "123456789"));
	}

	[Fact]
	public void CustomModbusParametersGiveCrc16Modbus()
	{
		// The parameters 003's Modbus framing uses.
		CRC crc = new CRC();
		crc.InitCustom(16, 0x8005, true, true, 0, 0xEAA8);
		Assert.Equal(0x4B37u, Compute(crc, "123456789"));
	}

	[Fact]
	public void InitRestartsTheChecksum()
	{
		CRC crc = new CRC();
		Compute(crc, "garbage");
		// Without this reset, the bytes of "garbage" would stay in the running value and the check
		// below would fail.
		crc.Init(CRC.CRCalgorithm.CRC32);
		Assert.Equal(0xCBF43926u, Compute(crc, "123456789"));
	}

	[Fact]
	public void FileAndStreamChecksumReadToTheEnd()
	{
		string path = Path.GetTempFileName();
		try
		{
			File.WriteAllText(path, "123456789");
			Assert.Equal(0xCBF43926u, new CRC().GetFileCrc(path));

			using (BinaryReader reader = new BinaryReader(new MemoryStream(Encoding.ASCII.GetBytes("123456789"))))
				Assert.Equal(0xCBF43926u, new CRC().GetStreamCrc(reader));
		}
		finally
		{
			File.Delete(path);
		}
	}

	#endregion
}
