using System;
using System.IO;
using System.Text;

using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Zip.Compression;
using ICSharpCode.SharpZipLib.Zip.Compression.Streams;

using ICSharpCode.SharpZipLib.GZip;


namespace pelvibex
{
	internal class ZipLib
	{
		#region CompressStringToString, DecompressStringToString - Base64
		// --------------------------------------------------------------------------------
		//
		// Description: Gets the string to compress and returns the compressed string
		//              with the help of Base64
		//
		public static string GetCompressedString(string StringToCompress)
		{
			// convert string to a byte array
			byte[] bufferArray;                   
			// UTF-8 encoding keeps every non-ASCII character, so that text does
			// round-trip.
			bufferArray = ConvertStringToBytes(StringToCompress);
		
			// create memory stream
			MemoryStream ostream = new MemoryStream();

			// create out zip output stream with the memory stream
			Deflater deflater;
			deflater = new Deflater(Deflater.BEST_COMPRESSION);

			DeflaterOutputStream deflaterOos;
			// Uses a 131072-byte buffer with best compression. Close flushes the deflater and must
			// run before ostream.ToArray, or the output is incomplete.
			deflaterOos = new DeflaterOutputStream(ostream, deflater, 131072);
			deflaterOos.Write(bufferArray, 0, bufferArray.Length);
			deflaterOos.Close();

			// close the compressor and return the memory stream in a byte format
			byte[] cString = ostream.ToArray();
			
			
			// return the compressed byte array data in string (encoded in Base64)
			String x = Convert.ToBase64String(cString);
 
 			// destroy the memory stream and the ziloutput stream objects
			ostream.Close();
			ostream.Dispose();

			deflaterOos.Close();
			deflaterOos.Dispose();

			// now return the compressed string
			return x;
		}
		// --------------------------------------------------------------------------------
		// decompress string and return it
		public static String GetDecompressedString(String StringToDecompress)
		{
			// convert the string to a byte array delegate
			byte[] CompressedStringByteArray;          
			CompressedStringByteArray = Convert.FromBase64String(StringToDecompress);
	
			// Reads a raw zlib stream, which matches what GetCompressedString writes.
			// Convert.FromBase64String throws FormatException on bad input.
			InflaterInputStream inflator = new InflaterInputStream(new MemoryStream(CompressedStringByteArray));                               
			inflator.Flush();

			MemoryStream ms = new MemoryStream();

			byte[] buffer = new byte[4096];
			int szRead;
			// Reads in 4096-byte chunks until Read returns 0.
			while ((szRead = inflator.Read(buffer,0,buffer.Length)) > 0)
			{
				ms.Write(buffer,0,szRead);
			}
			inflator.Close();
			inflator.Dispose();

			// convert the decompressed byte array to a string and then return it
			byte[] ss = ms.ToArray();
			ms.Close();
			ms.Dispose();
    
			return ConvertBytesToString(ss);
		}

		

		#endregion


		#region ConvertStringToBytes, ConvertBytesToString
		// --------------------------------------------------------------------------------
		//
		// Description: Converts a string to a byte array
		//
		public static byte[] ConvertStringToBytes(String StringToConvert)
		{
			// return a byte array
			String s = StringToConvert;
			Encoding enc = new UTF8Encoding();
			byte[] arr = enc.GetBytes(s);
			return arr;
		}
		// --------------------------------------------------------------------------------
		//
		// Description: Converts a byte array to a string
		//
		public static String ConvertBytesToString(Byte[] BytesToConvert)
		{
			// return a regular string
			Encoding enc = new UTF8Encoding();
			string js;
			js = enc.GetString(BytesToConvert, 0, BytesToConvert.Length);
			return js;
		}
		#endregion
	}
}
