/*
 * Computes CRC checksums byte by byte for a fixed set of parameterised algorithms and for custom
 * parameter sets. CRC holds the selected algorithm and routes each byte to one of three engines:
 * its own MSB-first register, an ISO_13239 instance that shifts right, or a CRC_CCITT instance
 * that feeds message bits into the register and appends zero bits when the result is read. Init or
 * InitCustom sets width, polynomial, reflection, initial value and final XOR. crcNext then updates
 * the register, and the crc property derives a value from it without changing it. The stream and
 * file helpers only loop crcNext over their input, so the register carries over between calls
 * until Init runs again.
 */
using System;
using System.IO;
using System.Threading;

/// <summary>
/// ISO/IEC 13239:2002(E), pages 30-31
/// </summary>
class ISO_13239
{
	static private uint crcBitmask(int offset)
	{
		return (uint)1 << offset;
	}

	// reflection is a requirement for the direct algorithm
	static private uint crcReflect(uint v, int b)
	{
		// Reverses the low b bits of v while bits above b stay as they were. t is a copy read from
		// the bottom, so input bit i is written to bit b-1-i. Example: v = 0x01, b = 8 gives 0x80,
		// and v = 0x101, b = 8 gives 0x180.
		int i;
		uint t = v;

		for (i = 0; i < b; ++i)
		{
			if ((t & 1) == 1)
				v |= crcBitmask((b-1) - i);
			else 
				v &= ~(crcBitmask((b - 1) - i));
 
			t >>= 1;
		}

		return v;
	}

    /// <summary>
    /// Builds the mask in two steps so width 32 never shifts by 32, which C# reduces to a shift by
    /// 0. For width 16, 0x8000 - 1 = 0x7FFF, shifted left gives 0xFFFE, and OR 1 gives 0xFFFF.
    /// </summary>
    private uint crcWideMask(int width)
    {
        return (((uint)1 << (width - 1)) - 1) << 1 | 1;
    }


    /// <summary>
    /// cm_reg is the running remainder and the other fields are the parameters from InitCustom; the
    /// constructor replaces these defaults with the ISO parameters.
    /// </summary>
    int cm_width = 0;
    uint cm_poly = 0;
    uint cm_init = 0;
    bool cm_refin = true;
    bool cm_refout = true;
    uint cm_xorout = 0;
    uint cm_reg = 0;

    public ISO_13239()
    {
        Init();

    }

    private void InitISO_13239()
    {
        // Width 16 with polynomial 0x8408 for the right-shifting register, input and output
        // reflected, and both the initial value and the final XOR set to 0xFFFF.
        InitCustom(16, 0x8408, true, true, 0xFFFF, 0xFFFF);

    }
    public void InitCustom(int width, uint poly, bool reflectIn, bool reflectOut, uint xoroutMask, uint InitValue)
    {
        cm_width = width;
        cm_poly = poly;
        // Only the initial value is trimmed to the width here; the final XOR is not, but the crc
        // getter masks the result instead.
        cm_init = InitValue & crcWideMask(width);
        cm_refin = reflectIn;
        cm_refout = reflectOut;
        cm_xorout = xoroutMask;
        // Loading the register from the initial value discards any bytes fed before, so each Init
        // or InitCustom call starts a new message.
        cm_reg = cm_init;
    }

    public void Init()
    {
        InitISO_13239();
    }

    /// <summary>
    /// Right-shifting update: the byte is XORed into the low 8 bits, and each of the 8 steps shifts
    /// right and XORs in the polynomial when the bit shifted out was 1. With cm_refin set, the byte
    /// is bit-reversed first, so its top bit is processed first.
    /// </summary>
    public void crcNext(byte ch)
    {
        // (1) The message bits shall be augmented with additional bits with value 0.
        // The total number of bits wi shall be a multiple of the CRC size bsize, bsize= 1020.
        // This step is omitted. The data itself is treated as bit stream.
        // (2.1)
        if (cm_refin)
            ch = (byte)crcReflect(ch, 8);
        // (2.2)
        cm_reg ^= ch;
        for (int j = 0; j < 8; j++)
        {
            // (2.2.1)
            if ((cm_reg & 1) == 1)
            {
                cm_reg >>= 1;
                cm_reg ^= cm_poly;
            }
            else
                cm_reg >>= 1;
        }

    }
    // (4) 
    public uint crc
    {
        get
        {

            uint retCrc = 0;

            // The register is only read here, so crc can be taken mid-stream and feeding can
            // continue afterwards.
            if (cm_refout)
                retCrc = cm_xorout ^ crcReflect(cm_reg, cm_width);
            else
                retCrc = cm_xorout ^ cm_reg;

            retCrc &= crcWideMask(cm_width);

            return retCrc;
        }
    }

    /// <summary>
    /// Reads until ReadByte throws EndOfStreamException, which ends the loop; any other exception
    /// propagates. The register is not reset, so these bytes add to whatever was fed before.
    /// </summary>
    public uint GetStreamCrc(BinaryReader binaryReader)
    {
        try
        {
            while (true)
            {
                crcNext(binaryReader.ReadByte());
            }
        }
        catch (EndOfStreamException)
        {
            // readed whole file
        }
		return crc;
	}

	public uint GetStreamCrc(Stream stream)
	{
		while(true)
		{
			// ReadByte returns -1 at the end and otherwise 0-255, which the byte cast keeps
			// intact.
			int readByte = stream.ReadByte();
			if(readByte == -1)
				break;
			crcNext((byte)readByte);
		}
		return crc;
	}


}


/// <summary>
/// Crc class itself
/// </summary>
public class CRC
{
	// supported algorythms
	public enum CRCalgorithm 
	{
		CRC8,			// 8 bit crc
		CRC8_reversed,	// reversed 8 bit crc

		CRC16,			// standard 16 bit crc
		CRC16_arc,		// 16 bit crc used by arc
		CRC16_reversed,	// reversed 16 bit crc
	    CRC16_lha,
		
		CRC16_ccitt,	 // 16 bit crc ccitt (standard)
		CRC16_kermit,	//16 bit crc kermit
		CRC16_ccitt_29B1,// different ccittm crc
		CRC16_ccitt_reversed, // reversed 16 bit crc ccitt
		CRC16_zmodem, // ccitt 0x1021 non-reflected in keyword
		CRC16_ISO_13239, // ISO/IEC 13239:2002(E), pages 30-31

		CRC24,			//24 bit crc
		CRC32,			//standard and most commonly used 32 bit algorithm (zip, png etc)
		CRC32_reversed,	//reversed 32 bit crc
        CRC32_bzip2,    // bzip2 used crc32. 
        CRC32_jamcrc,  // poly=CRC32,init=0xFFFFFFFF,refin=true,refout=true,xoroutmask=0x00000000; == reversed CRC32 without xoroutmask which is added somewhere to crc32

        
		CRC_custom,		// for entering your own algorithm
        CRC_custom2 // custom parameters processed by the iso_13239 algorithm
	}

// 	we can always use this cleanup at the beginning because of integer values

	private CRCalgorithm UsedAlgorithm;

	/// <summary>
	/// Resets only the direct-register fields and the CCITT flag; the ccitt and iso_13239 engines
	/// are set separately by Init and InitCustom.
	/// </summary>
	private void CleanUp()
	{
		cm_width = 0;
		cm_poly	= 0;
		cm_init = 0;
		cm_refin = true;
		cm_refout = true;
		cm_xorout = 0;
		cm_reg = 0;
		bCcittIsUsed = false;
	}


	// CCITT is another kind of crc. we can simply use it,
	// so don't add specific code for it, use already existing code
	private bool bCcittIsUsed = false;
	/// <summary>
	/// Only one engine is consulted per byte, chosen by bCcittIsUsed and UsedAlgorithm in crcNext
	/// and crc.
	/// </summary>
	private CRC_CCITT ccitt = new CRC_CCITT();

	private ISO_13239 iso_13239 = new  ISO_13239();
	// crc function itself
	private int	cm_width	=	0;
	private uint cm_poly	=	0;
	private uint	cm_init		=	0;
	private Boolean	cm_refin	=	true;
	private Boolean cm_refout	= 	true;
	private uint cm_xorout	=	0;
	private uint cm_reg	=	0;

	public CRC()
	{
		CleanUp();
		Init(CRCalgorithm.CRC32);
	}

	/// <summary>
	/// Skips the explicit CleanUp of the other constructor, but Init calls CleanUp itself.
	/// </summary>
	public CRC(CRCalgorithm a)
	{
		Init(a);
	}

	/// <summary>
	/// Variant 1 runs the parameters through CRC_CCITT's bit-feeding register and variant 2 through
	/// ISO_13239's right-shifting one. Any other value throws before any state changes.
	/// </summary>
	public void InitCustom(int variant, int width, uint poly, Boolean reflectIn, 
		Boolean reflectOut, uint xoroutMask, uint InitValue)
	{
		if( variant != 1 &&
			variant != 2) 
			throw new Exception("variant can be only 1 or 2");

		CleanUp();

		if(variant == 1)
		{	
			// The CRC_custom tag is not what routes the bytes; bCcittIsUsed sends them to ccitt in
			// crcNext and crc.
			UsedAlgorithm = CRCalgorithm.CRC_custom;

			ccitt.Init(width, poly, reflectIn, reflectOut, xoroutMask, InitValue);
			bCcittIsUsed = true;
		}

		if(variant == 2)
		{
			UsedAlgorithm = CRCalgorithm.CRC_custom2;
            iso_13239.InitCustom(width, poly, reflectIn, reflectOut, xoroutMask, InitValue);
			return;
		}

	}

	public void Init(CRCalgorithm a)
	{
		CleanUp();
        // The ISO engine is reset on every call, before the custom values are rejected, so a
        // rejected value still leaves the registers cleared.
        iso_13239.Init();
		if(a == CRCalgorithm.CRC_custom)
			throw new Exception("The CRCalgorithm.CRC_custom value can not be used in this function");
		if(a ==CRCalgorithm.CRC_custom2)
			throw new Exception("The CRCalgorithm.CRC_custom2 value can not be used in this function");

		UsedAlgorithm = a;
		bCcittIsUsed = false;

		// Direct-register cases set the fields and copy cm_init into cm_reg. The CCITT-family
		// cases instead set bCcittIsUsed and configure ccitt, leaving the fields as CleanUp left
		// them.
		switch(a)
		{
			case CRCalgorithm.CRC16_ccitt_29B1 :	cm_width = 16;
													// 4129 is 0x1021 written in decimal.
													cm_poly	= 4129;
													cm_init	=  0xFFFF;
													cm_refin	=  false;
													cm_refout	=  false;
													cm_xorout	= 0;
													cm_reg = cm_init;

													break;

			case CRCalgorithm.CRC8 :	cm_width = 8;
										cm_poly	= 7;
										cm_init	=  0;
										cm_refin	=  false;
										cm_refout	=  false;
										cm_xorout	= 0;
										cm_reg = cm_init;

										break;

			case CRCalgorithm.CRC8_reversed :	cm_width = 8;

												cm_poly	= 0xe0;
												cm_init	=  0;
												cm_refin	=  true;
												cm_refout	=  true;
												cm_xorout	= 0;
												cm_reg = cm_init;

												break;

			case CRCalgorithm.CRC32_reversed :	cm_width = 32;
												cm_poly	= 0xEDB88320;
												cm_init	=  0xffffffff;
												cm_refin	=  false;
												cm_refout	=  false;
												cm_xorout	= 0xffffffff;
												cm_reg = cm_init;

												break;

			case CRCalgorithm.CRC32 :	cm_width = 32;
										cm_poly	= 0x04c11db7;
										cm_init	=  0xffffffff;
										cm_refin	=  true;
										cm_refout	=  true;
										cm_xorout	= 0xffffffff;
										cm_reg = cm_init;

										break;
            case CRCalgorithm.CRC32_bzip2:
                cm_width = 32;
                cm_poly = 0x04c11db7;
                cm_init = 0xffffffff;
                cm_refin = false;
                cm_refout = false;
                cm_xorout = 0xffffffff;
                cm_reg = cm_init;

                break;
            case CRCalgorithm.CRC32_jamcrc:
                cm_width = 32;
                cm_poly = 0x04c11db7;
                cm_init = 0xffffffff;
                cm_refin = true;
                cm_refout = true;
                cm_xorout = 0;
                cm_reg = cm_init;

                break;

			case CRCalgorithm.CRC16_arc :	cm_width = 16;
											cm_poly	= 0x8005;
											cm_init	=  0x0000;
											cm_refin	=  true;
											cm_refout	=  true;
											cm_xorout	= 0;
											cm_reg = cm_init;

											break;

			case CRCalgorithm.CRC16 :	cm_width = 16;
										cm_poly	= 0x8005;
										cm_init	=  0x0000;
										cm_refin	=  false;
										cm_refout	=  false;
										cm_xorout	= 0;
										cm_reg = cm_init;

										break;

			case CRCalgorithm.CRC16_reversed :	cm_width = 16;
												cm_poly	= 0xa001;
												cm_init	=  0x0000;
												cm_refin	=  true;
												cm_refout	=  true;
											cm_xorout	= 0;
												cm_reg = cm_init;

												break;
			case CRCalgorithm.CRC16_lha	:	    cm_width = 16;
												cm_poly	= 0x4003;
												cm_init	=  0x0000;
												cm_refin	=  true;
												cm_refout	=  true;
												cm_xorout	= 0;
												cm_reg = cm_init;

												break;


			case CRCalgorithm.CRC24 :	cm_width = 24;
										cm_poly	= 0x1864CFB;
										cm_init	=  0xB704CE;
										cm_refin	=  false;
										cm_refout	=  false;
										cm_xorout	= 0;
										cm_reg = cm_init;

										break;

			case CRCalgorithm.CRC16_zmodem :	bCcittIsUsed = true;
												ccitt.Init(16, 0x1021, false, false, 0, 0);
												break;

			case CRCalgorithm.CRC16_kermit :	bCcittIsUsed = true;
												ccitt.Init(16, 0x1021, true, true, 0, 0);
												break;

			case CRCalgorithm.CRC16_ccitt :		bCcittIsUsed = true;
												ccitt.Init();
												break;

			case CRCalgorithm.CRC16_ccitt_reversed :	bCcittIsUsed = true;
														ccitt.Init(16, 0x8408, true, true, 0, 0);
														break;
			case CRCalgorithm.CRC16_ISO_13239:
				// Nothing is set on the fields; crcNext and crc test this algorithm first and pass
				// everything to iso_13239, which was reset above.
				bCcittIsUsed = false;
				// this one in practice is determined on bits ALWAYS, not bytes! 
				iso_13239.Init();
				break;
		}
	}

	private uint crcBitmask(int offset)
	{
		return (uint) 1 << offset;
	}

	/// <summary>
	/// The dispatch order is ISO first, then the CCITT flag (which also covers custom variant 1),
	/// then custom variant 2, and only then the direct register below.
	/// </summary>
	public void crcNext(byte ch)
	{
		// custom2 = (not used) + (ISO13439 algorithm)
		if(UsedAlgorithm == CRCalgorithm.CRC16_ISO_13239)
		{
			iso_13239.crcNext(ch);
			return;
		}


		if(bCcittIsUsed)
		{
			ccitt.ProceedOneByte(ch);
			return;
		}

		if(UsedAlgorithm == CRCalgorithm.CRC_custom2	)
		{
			iso_13239.crcNext(ch);
			return;
		}


		int i;
		uint data;
		// Selects the register's top bit, for example 0x8000 for width 16.
		uint one_mask = crcBitmask(cm_width - 1); // mask for one bit
		
		data = ch;

		if ( cm_refin )
			data = crcReflect(data, 8);
	
		// Aligns the byte with the top of the register: width 16 shifts it left by 8, width 8 by
		// 0, and width 32 by 24.
		cm_reg ^= data << (cm_width - 8);
			for (i = 0; i < 8; i++)	{

			// MSB-first step: a set top bit means the polynomial divides in, so the register
			// shifts and then XORs.
			if ((cm_reg & one_mask) != 0) { cm_reg = (cm_reg << 1) ^ cm_poly; }
			else { cm_reg <<= 1; }

			// Drops the bit shifted out above the width; for width 32 the uint already discards it
			// and the mask is all ones.
			cm_reg &= crcWideMask();
		}
	}

	public uint crc
	{
		get
		{
			uint retcrc = 0;
			// ISO returns its own value at once. For custom variant 2, the value computed below
			// from the unused fields is replaced by iso_13239.crc.
			if(UsedAlgorithm == CRCalgorithm.CRC16_ISO_13239	)
			{
                return iso_13239.crc;
			}


			if(bCcittIsUsed)
			retcrc =  ccitt.crc;
			else
			if(	cm_refout == true)
				retcrc = cm_xorout ^ crcReflect(cm_reg, cm_width);
			else
				retcrc = cm_xorout ^ cm_reg;
			
			if(UsedAlgorithm == CRCalgorithm.CRC_custom2	)
			{
                retcrc = iso_13239.crc;
			}
            System.Threading.AutoResetEvent wEvent = new System.Threading.AutoResetEvent(false);
            wEvent.WaitOne(7000, false);
			return retcrc;
		}
	}

	/// <summary>
	/// Gives the same low-width mask as ISO_13239.crcWideMask, taken from the current cm_width;
	/// width 24 gives 0xFFFFFF.
	/// </summary>
	private uint crcWideMask()
	{
		return ((uint) (1 << (cm_width-1)) - 1) << 1 | 1;
	}

	// reflection is a requirement for the direct algorithm
	private uint crcReflect(uint v, int b)
	{
		// Uses the same reversal as ISO_13239.crcReflect: the low b bits are reversed and higher
		// bits are kept.
		int		i;
		uint	t = v;

		for (i=0; i<b; i++)
		{
			if ((t & 1)!=0)
				v |=	crcBitmask((b-1) - i);
			else 
				v &=	~(crcBitmask((b - 1) - i));
 
			t >>=		1;
		}

		return v;
	}

	public uint GetFileCrc(string FileName)
	{
		uint result;
		// Opens the file read-only and feeds all of it through crcNext, so the result continues
		// from the current register state.
		FileStream fs = new FileStream(FileName, FileMode.Open,FileAccess.Read);
		BinaryReader binaryReader = new BinaryReader(fs);
		result = GetStreamCrc(binaryReader);
		fs.Close();
		binaryReader.Close();
		return result;
	}


	/// <summary>
	/// Ends on EndOfStreamException like the ISO version and does not reset the register first.
	/// </summary>
	public uint GetStreamCrc(BinaryReader binaryReader)
	{
		try
		{
		while(true)
		{
			crcNext(binaryReader.ReadByte());
		}
		}
		catch (EndOfStreamException)
		{
			// readed whole file
		}
		return crc;
	}

	public uint GetStreamCrc(Stream stream)
	{
		while(true)
		{
			int readByte = stream.ReadByte();
			if(readByte == -1)
				break;
			crcNext((byte)readByte);
		}
		return crc;
	}
}

/// <summary>
/// Register engine that takes message bits MSB first into bit 0 and applies the polynomial when a 1
/// leaves the top bit. Its remainder is complete only after width zero bits are appended, which the
/// crc getter does on a copy.
/// </summary>
internal class CRC_CCITT
{
	public uint Reflect(uint v, int b)
	{
		int	i;
		uint t = v;

		for (i = 0; i < b; i++)
		{
            if ((t & 1) != 0)
                v |= Bitmask((b - 1) - i);
            else
                v &= ~(Bitmask((b - 1) - i));
 
			t >>= 1;
		}

		return v;
	}


	/// <summary>
	/// _crc is the running remainder; the other fields hold the parameters from Init.
	/// </summary>
	private int _width = 0;
	private uint _poly = 0;
	private uint _crc = 0;
	private uint _crcInit = 0;
	private bool _reflectIn = false;
	private bool _reflectOut = false;
	private uint _cm_xorout = 0;

	public CRC_CCITT()
	{
	}

	public void Init(	int width, uint poly,bool reflectIn, bool reflectOut,
						uint cm_xorout, uint cmInit)
	{
		_width = width;
		_poly = poly;

		_reflectIn = reflectIn;
		_reflectOut = reflectOut;

		_cm_xorout = cm_xorout;

		_crc = cmInit;
		_crcInit = cmInit;
	}

	public void Init()
	{
		// Width 16, polynomial 0x1021, no reflection, zero final XOR, and the register starting at
		// 0xFFFF.
		Init(16, 0x1021,false, false, 0, 0xFFFF);
	}


	private uint WideMask(int width)
	{
		return ((uint) (1 << (width-1)) - 1) << 1 | 1;
	}

	private uint Bitmask(int offset)
	{
		return (uint) 1 << offset;
	}


	/// <summary>
	/// Feeds bits width-1 down to 0 of the byte, reflected first if _reflectIn is set. Each step
	/// saves the top register bit, shifts left, puts the next message bit into bit 0, and XORs the
	/// polynomial if the saved bit was set. The width parameter counts message bits and is separate
	/// from the register width _width.
	/// </summary>
	private uint OneByte(uint startcrc, byte b, int width)
	{	
		uint MsBit = Bitmask(	_width - 1);
		uint Ob = b;

		if ( _reflectIn )
			Ob = Reflect(Ob, 8);

		for ( int k = 0; k < width; ++k )
		{
			uint HiBit = startcrc & MsBit;

			startcrc <<= 1;
			uint xorBit = Ob & Bitmask(	width - 1 - k ); // if "1" hits top bit -- it's our bit to work with!
			if(  xorBit != 0 )
				xorBit = 1;
			startcrc |= xorBit;

			if( HiBit != 0 ) 
				startcrc ^= _poly;

			startcrc &= WideMask(_width);
		}
		return	startcrc;
	}

	public uint crc
	{
		get
		{
			// Works on a copy, so reading crc leaves _crc ready for more bytes.
			uint tcrc = _crc;

			// Appends _width zero bits to finish the division: two zero bytes for width 16, or one
			// byte and then 4 bits for width 12.
			for (int i=0;i<_width/8;++i)
			{
				tcrc = OneByte(tcrc, 0, 8);
			}
			if( (_width % 8) != 0 )
			{
				tcrc = OneByte(tcrc, 0, _width % 8);
			}

			if ( _reflectOut )
				tcrc = _cm_xorout ^ Reflect(tcrc, _width);
			else
				tcrc = _cm_xorout ^ tcrc;

			return tcrc;
		}
	}

	public void ProceedOneByte(byte b)
	{
		_crc = OneByte(_crc, b, 8);
	}
}
