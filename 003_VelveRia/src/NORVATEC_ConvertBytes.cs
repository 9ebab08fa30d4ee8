/*
 * Reads and writes signed and unsigned 16-, 32- and 64-bit integers at a position in a byte array,
 * in a chosen byte order. The readers build each value from single bytes with shifts, so the
 * result does not depend on the host's byte order. The unsigned readers call the signed ones and
 * reinterpret the bits. The ref overloads move the caller's index past the value, and WriteBytes
 * returns the next free index, so a buffer can be read or filled one field after another. No
 * bounds are checked, so going past the array end throws.
 */
using System;

namespace VelveRia
{	
	
	public static class NORVATEC_ConvertBytes
	{

		public enum Endian : int 
		{
			BigEndian,
			LittleEndian
		}

		public static short ToInt16(byte[] array, int Index, Endian Endiannes)
		{
            switch (Endiannes)
			{
				case Endian.BigEndian:
					// Example: bytes 0x12,0x34 give 0x1234 = 4660 big-endian and 0x3412 = 13330
					// little-endian; bytes 0xFF,0xFE give 0xFFFE, which the short cast turns into
					// -2.
					return (short)((array[Index] << 8) + (array[Index+1]));
				case Endian.LittleEndian:
					return (short)((array[Index]) + (array[Index+1] << 8));
				// Any value outside the two members, such as an int cast to Endian, lands here.
				default: 
					throw new NotImplementedException("Endiannes not implemented");
			}
			
		}
		
       public static short ToInt16( byte[] array, ref int Index, Endian Endiannes)
       {
    	   	// The index moves past the two bytes before the read, so it stays moved even if the
    	   	// read throws.
    	   	Index += 2;
    	   	return NORVATEC_ConvertBytes.ToInt16(array, Index-2, Endiannes);
       	   	
       }

       public static int ToInt32(byte[] array, int Index, Endian Endiannes)
       {
            switch (Endiannes)
			{
				// The first byte shifted by 24 lands in the sign bit, so bytes 0x80,0,0,0 give
				// int.MinValue.
				case Endian.BigEndian:
					return (array[Index] << 24) +
						(array[Index + 1] << 16) +
						(array[Index + 2] << 8) +
						(array[Index + 3]);
				case Endian.LittleEndian:
					return (array[Index])+
						(array[Index + 1] << 8) +
						(array[Index + 2] << 16) +
						(array[Index + 3] << 24);
				default: 
					throw new NotImplementedException("Endiannes not implemented");
			}
       }
       
       public static int ToInt32( byte[] array, ref int Index, Endian Endiannes)
       {
    	   	Index +=4;
    	   	return NORVATEC_ConvertBytes.ToInt32(array, Index-4, Endiannes);
       }

       public static long ToInt64(byte[] array, int Index, Endian Endiannes)
       {
            switch (Endiannes)
			{
				// Each byte is widened to long before the shift, because int shifts use only the
				// low five bits of the count: without the cast, a shift by 56 would act as a shift
				// by 24.
				case Endian.BigEndian:
					return ((long)array[Index]     << 56) +
                           ((long)array[Index + 1] << 48) +
                           ((long)array[Index + 2] << 40) +
                           ((long)array[Index + 3] << 32) +
                           ((long)array[Index + 4] << 24) +
                           ((long)array[Index + 5] << 16) +
                           ((long)array[Index + 6] << 08) +
                           (array[Index + 7]);
				case Endian.LittleEndian:
					return (array[Index]) +
                           ((long)array[Index + 1] << 08) +
						   ((long)array[Index + 2] << 16) +
                           ((long)array[Index + 3] << 24) +
						   ((long)array[Index + 4] << 32) +
						   ((long)array[Index + 5] << 40) +
						   ((long)array[Index + 6] << 48) +
						   ((long)array[Index + 7] << 56);
				default: 
					throw new NotImplementedException("Endiannes not implemented");
			}
       }
       
       public static long ToInt64( byte[] array, ref int Index, Endian Endiannes)
       {
    	   	Index += 8;
    	   	return NORVATEC_ConvertBytes.ToInt64(array, Index-8, Endiannes);
       }
       
       public static ushort ToUInt16( byte[] array, int Index, Endian Endiannes )
       {
           	// The cast keeps the bit pattern, so a short of -2 becomes 65534.
           	return (ushort) ToInt16(array, Index, Endiannes);
       }
       
       public static ushort ToUInt16( byte[] array, ref int Index, Endian Endiannes)
       {
    	   	Index +=2;
    	   	return NORVATEC_ConvertBytes.ToUInt16(array, Index-2, Endiannes);
       }

       public static uint ToUInt32( byte[] array, int Index, Endian Endiannes )
       {
       	   	return (uint) ToInt32(array, Index, Endiannes);
       }
       
       public static uint ToUInt32( byte[] array, ref int Index, Endian Endiannes)
       {
    	   	Index +=4;
    	   	return NORVATEC_ConvertBytes.ToUInt32(array, Index-4, Endiannes);
       }

       public static ulong ToUInt64( byte[] array, int Index, Endian Endiannes )
       {
       	   	return (ulong) ToInt64(array, Index, Endiannes);
       }
       
       public static ulong ToUInt64( byte[] array, ref int Index, Endian Endiannes)
       {
    	   	Index +=8;
    	   	return NORVATEC_ConvertBytes.ToUInt64(array, Index-8, Endiannes);
       }

        /// <summary>
        /// An integer literal picks the int overload and writes four bytes, so cast it to short or
        /// long to write two or eight.
        /// </summary>
        public static int WriteBytes(byte[] array, int Index, Endian Endiannes, long value)
        {
            byte[] arr = BitConverter.GetBytes(value);

            // BitConverter gives the bytes in host order. The XOR is true only when the host order
            // and the requested order differ, and then the bytes are reversed. Example: int
            // 0x01020304 written BigEndian on a little-endian host comes out 04 03 02 01 and is
            // reversed to 01 02 03 04. Any value other than LittleEndian is written big-endian.
            if ( BitConverter.IsLittleEndian ^ (Endiannes == Endian.LittleEndian) )
                Array.Reverse(arr);

            arr.CopyTo(array, Index);

            // The result is Index plus 2, 4 or 8, depending on the value's type.
            return Index + arr.Length;
        }

        public static int WriteBytes(byte[] array, int Index, Endian Endiannes, ulong value)
        {
            byte[] arr = BitConverter.GetBytes(value);

			if ( BitConverter.IsLittleEndian ^ (Endiannes == Endian.LittleEndian) )
				Array.Reverse(arr);

			arr.CopyTo(array, Index);

            return Index + arr.Length;
        }

        public static int WriteBytes(byte[] array, int Index, Endian Endiannes, int value)
        {
            byte[] arr = BitConverter.GetBytes(value);

			if ( BitConverter.IsLittleEndian ^ (Endiannes == Endian.LittleEndian) )
				Array.Reverse(arr);

            arr.CopyTo( array, Index );

            return Index + arr.Length;
        }

        public static int WriteBytes(byte[] array, int Index, Endian Endiannes, uint value)
        {
            byte[] arr = BitConverter.GetBytes(value);

			if ( BitConverter.IsLittleEndian ^ (Endiannes == Endian.LittleEndian) )
				Array.Reverse(arr);

			arr.CopyTo( array, Index );

            return Index + arr.Length;
        }

        public static int WriteBytes(byte[] array, int Index, Endian Endiannes, short value)
        {
            byte[] arr = BitConverter.GetBytes(value);

			if ( BitConverter.IsLittleEndian ^ (Endiannes == Endian.LittleEndian) )
				Array.Reverse(arr);

		    arr.CopyTo( array, Index );

            return Index + arr.Length;
        }

        public static int WriteBytes(byte[] array, int Index, Endian Endiannes, ushort value)
        {
            byte[] arr = BitConverter.GetBytes(value);

			if ( BitConverter.IsLittleEndian ^ (Endiannes == Endian.LittleEndian) )
				Array.Reverse(arr);

			arr.CopyTo( array, Index );

            return Index + arr.Length;
        }



	}
}
