using System;

using System.IO;

/// <summary>
/// Summary description for CRC.
/// </summary>
public class CRC {


	#region CRC machinery

	/// <summary>
	/// Only CRC32 and the two CRC16 values use the built-in register; CRC_CCITT and CRC_custom are
	/// handled by the CRC_CCITT helper.
	/// </summary>
	public enum CRCalgorithm {

		CRC16_standart,
		CRC16_reversed,
		CRC32,
        CRC_CCITT,      /* Some specific sub-set of 'custom' CRC */
        CRC_custom
	} ;

	/// <summary>
	/// Picks which register crcNext and crc use: cm_reg or the ccitt helper.
	/// </summary>
	private CRC.CRCalgorithm UsedAlgorithm;
    private CRC_CCITT ccitt = new CRC_CCITT();

	private int cm_width = 0;
	private uint cm_poly = 0;
	private uint cm_init = 0;
	private bool cm_refin = true;
	private bool cm_refout = true;
	private uint cm_xorout = 0;
	private uint cm_reg = 0;



	/// <summary>
	/// Default DoCRC function, uses CRC32
	/// </summary>
    public CRC()
    {
        Init(CRCalgorithm.CRC32);
    }

    public CRC(CRCalgorithm a)
    {
        Init(a);
    }
   
    /// <summary>
    /// Initialize custom CRC machiner
    /// </summary>
    /// <param name="width">Registers width in bit</param>
    /// <param name="poly"></param>
    /// <param name="reflectIn">If true, each byte is reflected when it is added to the CRC</param>
    /// <param name="reflectOut">If true, the final CRC is reflected</param>
    /// <param name="xoroutMask">The CRC is XOR-ed with this mask after reflection and before being returned</param>
    /// <param name="InitValue">CRC register initial state</param>
    public void InitCustom(int width, uint poly, bool reflectIn, bool reflectOut, uint xoroutMask, uint InitValue)
    {
        UsedAlgorithm = CRCalgorithm.CRC_custom;
        ccitt.Init(width, poly, reflectIn, reflectOut, xoroutMask, InitValue);
    }


    public void Init(CRCalgorithm a)
    {

        // CRC_custom needs its parameters, so it can only be set through InitCustom.
        if (a == CRCalgorithm.CRC_custom)
            throw new System.Exception("The CRCalgorithm.CRC_custom value can not be used in the function");
            
        // Each branch below also resets the register, so calling Init again restarts the checksum.
        UsedAlgorithm = a;

        switch (a)
        {
            case CRCalgorithm.CRC32:
                cm_width = 32; // [bit]
                // Polynomials are written without their top bit, which is implied by the width.
                cm_poly = 0x04C11DB7;
                cm_init = 0xffffffff;
                cm_refin = true;
                cm_refout = true;
                cm_xorout = 0xffffffff;
                cm_reg = cm_init;
                break;
            case CRCalgorithm.CRC16_standart:	      /* "CRC-16" "CRC-IBM" */
                cm_width = 16; // [bit]
                cm_poly = 0x8005;
                cm_init = 0x0000;
                cm_refin = true;
                cm_refout = true;
                cm_xorout = 0x0000;
                cm_reg = cm_init;
                break;
            case CRCalgorithm.CRC16_reversed:	      /* "CRC-16 Reversed" "CRC-16 IBM Reversed"*/
                cm_width = 16; // [bit]
                cm_poly = 0x4003;
                cm_init = 0x0000;
                cm_refin = true;
                cm_refout = true;
                cm_xorout = 0x0000;
                cm_reg = cm_init;
                break;
            case CRCalgorithm.CRC_CCITT:
                ccitt.Init();
                break;
            default:
                // do nothing!
                break;
        }
    }

  

	private uint crcBitmask(int offset)
	{
		return (uint) 1 << offset;
	}

	/// <summary>
	/// Direct, table-less shift algorithm. The byte is XOR-ed into the top 8 bits of the register,
	/// so cm_width must be at least 8.
	/// </summary>
	public void crcNext(byte ch)
	{
        if (UsedAlgorithm == CRCalgorithm.CRC_CCITT || UsedAlgorithm == CRCalgorithm.CRC_custom)
        {
            ccitt.ProceedOneByte(ch);
            return;
        }

		System.UInt32 topbit;
		System.UInt32 inbyte = ch;  // We work all the time with System.UInt32 but the actual value of the CRC MUST occupy only cm_width bits!

		topbit = crcBitmask(cm_width - 1);

		if (cm_refin)
		{
			inbyte = crcReflect(inbyte, 8);
		}
		
		// For width 16 the byte lands in bits 8..15; for width 32 in bits 24..31.
		cm_reg ^= (inbyte << (cm_width - 8));
		for (int i = 0; i < 8; i++)
		{
			if ((cm_reg & topbit) != 0)
			{
				cm_reg = (cm_reg << 1) ^ cm_poly;
			}
			else
			{
				cm_reg <<= 1;
			}
			
			// Keeps the register to cm_width bits, because the left shift can carry bits above the
			// top bit.
			cm_reg &= crcWideMask();
		}
	}

	/// <summary>
	/// Reading the value does not change cm_reg, so more bytes can be fed afterwards and the result
	/// read again.
	/// </summary>
	public System.UInt32 crc 
	{
		get 
		{
			System.UInt32 crc_final = 0;

            if (UsedAlgorithm == CRCalgorithm.CRC_CCITT || UsedAlgorithm == CRCalgorithm.CRC_custom)
            {
                return ccitt.crc;
            }


			// Reflection comes before the final XOR, so the mask applies to the reflected value.
			if (cm_refout)
				crc_final = cm_xorout ^ crcReflect(cm_reg, cm_width);
			else
				crc_final = (cm_xorout ^ cm_reg);
			
			return crc_final;

		}

	}

	/// <summary>
	/// Built in two steps because (uint)1 &lt;&lt; 32 shifts by 0 in C#. For width 32: ((1 &lt;&lt;
	/// 31) - 1) &lt;&lt; 1 | 1 = 0xFFFFFFFF.
	/// </summary>
	private uint crcWideMask()
	{
		// Return mask with cm_width one-bits set
		return (((uint)1 << (cm_width - 1)) - 1) << 1 | (uint)1;
	}


	/// <summary>
	/// Only the lower b bits are swapped end for end and higher bits are kept. For v = 0x01, b = 8
	/// the result is 0x80.
	/// </summary>
	private uint crcReflect(uint v, int b)
	{
		// Reflect the lower b bits of variable v.
		int j;
		System.UInt32 temp = v;

		
		for (j=0; j<b; ++j)
		{
			// Reflecting some of the bits only
			if ((temp & 0x01) != 0)
			{
				v |= crcBitmask(b - 1 - j);
			}
			else
			{
				v &= ~crcBitmask(b - 1 - j);
			}
			temp >>= 1;
		}

		return v;
	}

	#endregion



	#region File CRC



	/// <summary>
	/// Calculates a file's CRC as a buch of BYTES
	/// </summary>
	/// <param name="FileName">Which file</param>
	public System.UInt32 GetFileCrc(string FileName)
	{
		System.UInt32 fileCrc;

        FileStream inputStream = new FileStream(FileName, FileMode.Open, FileAccess.Read);
        BinaryReader binaryReader = new BinaryReader(inputStream);

        fileCrc = GetStreamCrc(binaryReader);

        inputStream.Close();
        binaryReader.Close();

		return fileCrc;
	}

	/// <summary>
	/// Calulates a stream's CRC. 
	/// Concept: Lots of BYTES, till they're all read - easy for CRC...
	/// </summary>
	/// <param name="binaryReader"></param>
	public System.UInt32 GetStreamCrc(System.IO.BinaryReader binaryReader)
	{
        try
        {
            // The loop ends only when ReadByte throws EndOfStreamException at the end of the
            // stream; any other exception propagates.
            while (true)
            {
                crcNext(binaryReader.ReadByte());
            }
        }
        catch (System.IO.EndOfStreamException)
        {
            // nothing
        }

		return crc;
	}


	#endregion



}



/// <summary>
/// Summary description for CRC_CCITT.
/// </summary>
class CRC_CCITT
{
    public uint Reflect(uint v, int b)
    {
        // Reflect the lower b bits of variable v.
        int j;
        System.UInt32 temp = v;


        for (j = 0; j < b; ++j)
        {
            // Reflecting some of the bits only
            if ((temp & 0x01) != 0)
            {
                v |= Bitmask(b - 1 - j);
            }
            else
            {
                v &= ~Bitmask(b - 1 - j);
            }
            temp >>= 1;
        }

        return v;
    }


    private int _width = 0;
    private UInt32 _poly = 0;
    private UInt32 _crc = 0;
    private UInt32 _crcInit = 0;
    private bool _reflectIn = false;
    private bool _reflectOut = false;

    private UInt32 _cm_xorout = 0;


    public CRC_CCITT()
    {
    }

    /// <param name="width">Registers width in bit</param>
    /// <param name="poly"></param>
    /// <param name="reflectIn">If true, each byte is reflected when it is added to the CRC</param>
    /// <param name="reflectOut">If true, the final CRC is reflected</param>
    /// <param name="cm_xorout"></param>
    /// <param name="cmInit"></param>
    public void Init(int width, UInt32 poly, bool reflectIn, bool reflectOut, UInt32 cm_xorout, UInt32 cmInit)
    {
        _width = width;
        _poly = poly;
        _reflectIn = reflectIn;
        _reflectOut = reflectOut;
        _cm_xorout = cm_xorout;
        _crc = cmInit;          // current state
        _crcInit = cmInit;
    }

    /// <summary>
    /// Initilizes the CCITT machin with initial conditions
    /// </summary>
    public void Init()
    {
        // 16-bit width, polynomial 0x1021, initial value 0xFFFF, no reflection and no final XOR.
        Init(16, 0x1021, false, false, 0x0000, 0xffff);
    }



    /// <summary>
    /// Returns number in which the bits from LSB to 'width' Msb (starting from '0'), are SET
    /// </summary>
    /// <param name="width">The number of width to set in the returned number, counting from LSB to MSB</param>
    private UInt32 WideMask(int width)
    {
        return (((uint)1 << (width - 1)) - 1) << 1 | (uint)1;
    }

    private UInt32 Bitmask(int offset)
    {
        return (uint)1 << offset;
    }

    /// <summary>
    /// Shifts in the lowest `bitCount` bits of b, MSB first. The register width comes from _width, not
    /// from this parameter.
    /// </summary>
    private UInt32 OneByte(UInt32 startcrc, byte b, int bitCount)
    {
        UInt32 topbit = Bitmask(_width - 1);


        UInt32 c = b;
        // The cast keeps only the 8 reflected bits.
        if (_reflectIn) c = (byte)Reflect(c, 8);
        for (int i = 0; i < bitCount; i++)
        {
            UInt32 bit = startcrc & topbit;
            startcrc <<= 1;
            UInt32 cbit = c & Bitmask(bitCount - 1 - i);
            if (cbit != 0) cbit = 1;
            startcrc |= cbit;
            // The poly is XOR-ed in when the bit shifted out of the top was set.
            if (bit != 0) startcrc ^= _poly;
            startcrc &= WideMask(_width);
        }
        return startcrc;
    }


    /// <summary>
    /// Works on a copy of _crc, so reading does not disturb the running state.
    /// </summary>
    public UInt32 crc
    {
        get
        {
            int len = _width;
            UInt32 startcrc = _crc;

            // We work all the time with System.UInt32 but the actual value of the CRC MUST occupy only _width bits!

            for (int i = 0; i < len / 8; ++i)
            {
                startcrc = OneByte(startcrc, 0, 8);
            }
            if ((len % 8) != 0)
            {
                startcrc = OneByte(startcrc, 0, len % 8);
            }
            if (_reflectOut)
            {
                startcrc = _cm_xorout ^ Reflect(startcrc, _width);
            }
            else
            {
                startcrc = _cm_xorout ^ startcrc;
            }
            return startcrc;
        }
    }

    public void ProceedOneByte(byte b) 
    {
        _crc = OneByte(_crc, b, 8);
    }
}
