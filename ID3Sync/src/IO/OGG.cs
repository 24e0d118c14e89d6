using System;
using System.Collections;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace ID3Sync.IO
{
	/// <summary>
	/// Reads and writes metatags for OGG files
	/// </summary>
	public class OGG : IMetaParser
	{
		/// <summary>
		/// Only OGG is used by WriteTag; the other presets select different polynomial, init, xor
		/// and reflection settings.
		/// </summary>
		private enum CRCCode {CRC_CCITT, CRC16, CRC32, OGG};

		private int oggsStart;
		private ArrayList oggsSegments;
		private int vorbisStartSegment;
		private int vorbisSegments;
		private int vorbisStart;
		private int vorbisLength;
		private string filename;
		private string vendor;
		private ArrayList data;

		/// <summary>
		/// Parse metatags from the given filename
		/// </summary>
		/// <param name="filename">The file to parse and save metatags for</param>
		public OGG(string filename)
		{
			this.filename = filename;
			data = new ArrayList();
			oggsSegments = new ArrayList();
			ReadTag();
		}

		/// <summary>
		/// Read the ogg metatags into memory
		/// </summary>
		public void ReadTag()
		{
			data.Clear();

			// The reader and its stream are disposed on every exit, including the early return and
			// the throws.
			using (BinaryReader br = new BinaryReader(new FileStream(filename, FileMode.Open, FileAccess.Read)))
			{
				//Scan the start of the file to determine locations of the OGGS and vorbis comment
				int[] b = new int[5];
				int oggsFinds = 0;
				// b is a five-byte sliding window, so the "OggS" capture pattern plus a zero
				// version byte is found at any offset. At most two pages are examined.
				while (oggsFinds < 2 && (b[4] = br.BaseStream.ReadByte()) != -1)
				{
					//Get the OGGS start and segments
					if (b[0] == 'O' && b[1] == 'g' && b[2] == 'g' && b[3] == 'S' && b[4] == '\0')
					{
						// The lacing table belongs to the current page only; keeping an earlier
						// page's values would corrupt WriteTag.
						oggsSegments.Clear();
						oggsFinds++;
						oggsStart = (int)(br.BaseStream.Position - 5);
						// Offset 26 of an Ogg page header holds the segment count, and the lacing
						// values follow from offset 27.
						br.BaseStream.Seek(oggsStart + 26, SeekOrigin.Begin);
						int segments = br.ReadByte();
						for (int i = 0; i < segments; i++)
						{
							oggsSegments.Add(br.ReadByte());
						}

						//Scan the segments for the vorbis header
						int packetStart = oggsStart + 27 + segments; //Sum[i=0 to num_segments](segment_len[i]) + total_size_of_packet_headers + packet_position
						for (int i = 0; i < oggsSegments.Count; i ++)
						{
							int size = (byte)oggsSegments[i];
							int startingSegment = i;
							// A lacing value of 255 means the packet continues into the next
							// segment, so runs of 255 are summed into one packet size.
							while (i < oggsSegments.Count - 1 && (byte)oggsSegments[i] == 255)
							{
								i++;
								size += (byte)oggsSegments[i];
							}

							br.BaseStream.Seek(packetStart, SeekOrigin.Begin);
							// Packets shorter than the 7-byte header cannot be the comment header;
							// they are only skipped over.
							if (size >= 7)
							{
								byte[] header = br.ReadBytes(7);
								if (header[0] == 0x03 && header[1] == 'v' && header[2] == 'o' && header[3] == 'r' && header[4] == 'b' && header[5] == 'i' && header[6] == 's')
								{
									// A last lacing value of 255 on the page means the comment goes
									// on into the next page, which is neither read nor rewritten.
									if ((byte)oggsSegments[i] == 255)
									{
										throw new OGGException(Resource.GetString("exOGGNoComment"));
									}
									vorbisStartSegment = startingSegment;
									vorbisStart = (int)br.BaseStream.Position - 7;
									vorbisLength = size;
									// Lacing needs one extra segment even when the size is an
									// exact multiple of 255, e.g. 600 gives 255,255,90 (3) and 510
									// gives 255,255,0 (3).
									vorbisSegments = (vorbisLength / 255) + 1;
									ReadVorbisComment(br);
									return;
								}
							}
							packetStart += size;
						}

						//If no vorbis comment is found, reset file pointer
						br.BaseStream.Seek(packetStart, SeekOrigin.Begin);
					}

					b[0] = b[1];
					b[1] = b[2];
					b[2] = b[3];
					b[3] = b[4];
				}

				//Throw an error if no vorbis comment is found
				throw new OGGException(Resource.GetString("exOGGNoComment"));
			}
		}

		/// <summary>
		/// Read a vorbis comment
		/// </summary>
		/// <param name="br">The reader to read from</param>
		private void ReadVorbisComment(BinaryReader br)
		{
			// Skips the 7-byte packet type and "vorbis" marker. The lengths that follow are 32-bit
			// little-endian, matching BinaryReader.
			br.BaseStream.Seek(vorbisStart + 7, SeekOrigin.Begin);
			int vendorLength = ReadLength(br, 1);
			vendor = Encoding.UTF8.GetString(br.ReadBytes(vendorLength), 0, vendorLength);

			// Each comment takes at least its 4-byte length, so the count is checked against
			// remaining bytes in units of 4.
			int userLength = ReadLength(br, 4);
			for (int i = 0; i < userLength; i++)
			{
				int segLength = ReadLength(br, 1);
				string userComment = Encoding.UTF8.GetString(br.ReadBytes(segLength), 0, segLength);
				// Only the first '=' splits, so a value may itself contain '='. An entry with no
				// '=' rejects the whole tag.
				int divider = userComment.IndexOf('=', 0, userComment.Length);
				if (divider < 0)
				{
					throw new OGGException(Resource.GetString("exOGGNoComment"));
				}
				string key = userComment.Substring(0, divider);
				string value = userComment.Substring(divider + 1, userComment.Length - divider - 1);
				data.Add(new UserComment(key, value));
			}
		}

		/// <summary>
		/// Read a length or count and make sure the remaining file can hold that many units
		/// </summary>
		/// <param name="br">The reader to read from</param>
		/// <param name="unitSize">The minimum number of bytes taken by each unit</param>
		/// <returns>The length or count read</returns>
		private static int ReadLength(BinaryReader br, int unitSize)
		{
			int length = br.ReadInt32();
			long remaining = br.BaseStream.Length - br.BaseStream.Position;
			// Dividing remaining by unitSize avoids the int overflow that length * unitSize could
			// cause for large lengths.
			if (length < 0 || length > remaining / unitSize)
			{
				throw new OGGException(Resource.GetString("exOGGNoComment"));
			}
			return length;
		}

		/// <summary>
		/// Assemble a vorbis comment based off of our data sets
		/// </summary>
		/// <returns></returns>
		private byte[] AssembleTag()
		{
			MemoryStream ms = new MemoryStream();
			BinaryWriter bw = new BinaryWriter(ms);

			//Write the starting bytes
			bw.Write(new byte[] {0x03, (byte)'v', (byte)'o', (byte)'r', (byte)'b', (byte)'i', (byte)'s'});

			//Write the vendor tag
			byte[] vendorBytes = Encoding.UTF8.GetBytes(vendor);
			bw.Write(vendorBytes.Length);
			bw.Write(vendorBytes);

			//Write the number of user comments we have
			bw.Write(data.Count);

			foreach (UserComment v in data)
			{
				string user = v.Key + "=" + v.Value;
				byte[] userBytes = Encoding.UTF8.GetBytes(user);
				bw.Write(userBytes.Length);
				bw.Write(userBytes);
			}

			//Write out the framing byte
			bw.Write((byte)1);

			//Return the data
			return ms.ToArray();
		}

		/// <summary>
		/// Write tags out to disk by modifying the raw file. All tags will be cleared.
		/// </summary>
		public void WriteTag()
		{
			using (BinaryWriter bw = new BinaryWriter(new FileStream(filename, FileMode.Open)))
			{
				//Grab the logical streams: 
				//* OGGS header + segments
				//* Setup header to EOF
				//* Pad between

				//After vorbis comment
				byte[] afterVorbis = new byte[bw.BaseStream.Length - vorbisStart - vorbisLength];
				bw.BaseStream.Seek(vorbisStart + vorbisLength, SeekOrigin.Begin);
				bw.BaseStream.Read(afterVorbis, 0, afterVorbis.Length);

				//Before vorbis comment and after OGGS
				byte[] betweenOggAndVorbis = new byte[vorbisStart - oggsStart - 27 - oggsSegments.Count];
				bw.BaseStream.Seek(oggsStart + 27 + oggsSegments.Count, SeekOrigin.Begin);
				bw.BaseStream.Read(betweenOggAndVorbis, 0, betweenOggAndVorbis.Length);

				//Remove old vorbis segments
				int i;
				// Removes the old comment's lacing values at the same position in the table;
				// vorbisSegments must still hold the old count here.
				for (i = 0; i < vorbisSegments; i++)
				{
					oggsSegments.RemoveAt(vorbisStartSegment);
				}

				//Add new vorbis segments
				byte[] vorbis = AssembleTag();
				int remaining = vorbis.Length;
				int newVorbisSegments = (vorbis.Length / 255) + 1;

				// The header grows one byte per extra lacing value, e.g. going from 2 to 3
				// segments moves the comment start forward by 1. This keeps a later WriteTag
				// correct without calling ReadTag again.
				vorbisStart += newVorbisSegments - vorbisSegments;
				vorbisSegments = newVorbisSegments;
				vorbisLength = remaining;
				for (i = 0; i < vorbisSegments; i++)
				{
					// remaining drops by 255 each pass, so the last value is the leftover below
					// 255, e.g. 600 gives 255,255,90.
					oggsSegments.Insert(vorbisStartSegment + i, (byte)(remaining >= 255 ? 255 : remaining));
					remaining -= 255;
				}

				//Write out new OGGS header
				bw.BaseStream.Seek(oggsStart + 22, SeekOrigin.Begin);
				// The checksum field at offset 22 must be zero while the page CRC is computed; the
				// real value is written at the end.
				bw.Write(0); //Clear out the CRC
				bw.Write((byte)oggsSegments.Count);
				foreach (byte b in oggsSegments)
				{
					bw.Write(b);
				}

				//Write our new data
				bw.Write(betweenOggAndVorbis, 0, betweenOggAndVorbis.Length);
				bw.Write(vorbis, 0, vorbis.Length);
				bw.Write(afterVorbis, 0, afterVorbis.Length);
				// Truncates the leftover tail when the new comment is shorter than the old one.
				bw.BaseStream.SetLength(bw.BaseStream.Position);

				//Calculate the new CRC
				int block = 27 + oggsSegments.Count;
				foreach (byte b in oggsSegments)
				{
					block += b;
				}

				byte[] raw = new byte[block];
				bw.BaseStream.Seek(oggsStart, SeekOrigin.Begin);
				bw.BaseStream.Read(raw, 0, raw.Length);

				CRCTool crc = new CRCTool(CRCCode.OGG);
				int checksum=(int)crc.TableFast(raw);
				bw.BaseStream.Seek(oggsStart + 22, SeekOrigin.Begin);
				// The checksum is stored little-endian, which BinaryWriter.Write(int) produces.
				bw.Write(checksum);

			}
		}

		#region CRC Calculation

		/// <summary>
		/// Some CRC code I found over the interweb
		/// </summary>
		private class CRCTool
		{
			// "Width of CRC" Order of the CRC-Algorithm
			int order = 16;
			// "CRC-Polynomial"
			ulong polynom = 0x1021;
			// "Direct (true or false)"
			int direct = 1;
			// "CRC-Initializationvalue"
			ulong crcinit = 0xFFFF;
			// "CRC-Xor mask"
			ulong crcxor = 0x0;
			// "reflect all input bytes "
			int refin = 0;
			// "reflect CRC result"
			int refout = 0;

			ulong crcmask;
			ulong crchighbit;

			ulong[] crctab = new ulong[256];

			ulong crcinit_direct;
			ulong crcinit_nondirect;

			public CRCTool(CRCCode CodingType)
			{
				switch (CodingType)
				{
					case CRCCode.CRC_CCITT:
						order = 16;
						direct = 1;
						polynom = 0x1021;
						crcinit = 0xFFFF;
						crcxor = 0x0;
						refin = 0;
						refout = 0;
						break;
					case CRCCode.CRC16:
						order = 16;
						direct = 1;
						polynom = 0x8005;
						crcinit = 0x0;
						crcxor = 0x0;
						refin = 1;
						refout = 1;
						break;
					case CRCCode.CRC32:
						order = 32;
						direct = 1;
						polynom = 0x04c11db7;
						crcinit = 0xFFFFFFFF;
						crcxor = 0xFFFFFFFF;
						refin = 1;
						refout = 1;
						break;
					case CRCCode.OGG:
						order = 32;
						direct = 1;
						polynom = 0x04c11db7;
						crcinit = 0x0;
						crcxor = 0x0;
						refin = 0;
						refout = 0;
						break;
				}
				// Built in two shifts so order 64 would not need 1 << 64, which C# masks to a
				// shift by 0. For order 32 this gives 0xFFFFFFFF.
				crcmask = ((((ulong)1 << (order - 1)) - 1) << 1) | 1;
				crchighbit = (ulong)1 << (order - 1);

				GenerateCRCTable();

				// Only the direct == 1 branch is ever taken by the presets. It derives the init
				// for Table and BitByBit by running the register backwards.
				if (direct == 0)
				{
					ulong i, bit;

					crcinit_nondirect = crcinit;
					crcinit_direct = crcinit;
					for (i = 0; i < (ulong)order; i++)
					{
						bit = crcinit_direct & crchighbit;
						crcinit_direct <<= 1;
						if (bit != 0)
						{
							crcinit_direct ^= polynom;
						}
					}

					crcinit_direct &= crcmask;
				}
				else
				{
					ulong i, bit;

					crcinit_direct = crcinit;
					crcinit_nondirect = crcinit;
					for (i = 0; i < (ulong)order; i++)
					{
						bit = crcinit_nondirect & (ulong)1;
						if (bit != 0)
						{
							crcinit_nondirect ^= polynom;
						}
						crcinit_nondirect >>= 1;
						if (bit != 0)
						{
							crcinit_nondirect |= crchighbit;
						}
					}
				}
			}


			/// <summary>
			/// This is a fast table lookup CRC that seems to work for some codings (like ogg)
			/// </summary>
			/// <param name="p"></param>
			/// <returns></returns>
			public ulong TableFast(byte[] p)
			{
				ulong crc;
				crc = crcinit_direct;
				if (refin != 0)
				{
					crc = Reflect(crc, order);
				}
				if (refin == 0)
				{

					for (int i = 0; i < p.Length; i++)
					{
						// Bits above order pile up in the ulong but never reach the index, because
						// of the 0xff mask; crcmask trims them at the end.
						crc = ((crc << 8) ^ crctab[((crc >> (order - 8)) & 0xff) ^ p[i]]);
					}
				}
				else
				{
					for (int i = 0; i < p.Length; i++)
					{
						crc = (crc >> 8) ^ crctab[(crc & 0xff) ^ p[i]];
					}
				}

				if ((refout ^ refin) != 0)
					crc = Reflect(crc, order);
				crc ^= crcxor;
				crc &= crcmask;

				return (crc);
			}

			/// <summary>
			/// This is the table based CRC decoder (more general)
			/// </summary>
			/// <param name="p"></param>
			/// <returns></returns>
			public ulong Table(byte[] p)
			{
				ulong crc;

				crc = crcinit_nondirect;
				if (refin != 0)
				{
					crc = Reflect(crc, order);
				}
				if (refin == 0)
				{
					for (int i = 0; i < p.Length; i++)
					{
						crc = ((crc << 8) | p[i]) ^ crctab[(crc >> (order - 8)) & 0xff];
					}
				}
				else
				{
					for (int i = 0; i < p.Length; i++)
					{
						crc = (ulong)(((int)(crc >> 8) | p[i] << (order - 8)) ^ (int)crctab[crc & 0xff]);
					}
				}
				if (refin == 0)
				{
					// The augmented algorithm pushes order/8 zero bytes through to flush the data
					// out of the register.
					for (int i = 0; i < (order / 8); i++)
					{
						crc = (crc << 8) ^ crctab[(crc >> (order - 8)) & 0xff];
					}
				}
				else
				{
					for (int i = 0; i < (order / 8); i++)
					{
						crc = (crc >> 8) ^ crctab[crc & 0xff];
					}
				}

				if ((refout ^ refin) != 0)
					crc = Reflect(crc, order);
				crc ^= crcxor;
				crc &= crcmask;

				return (crc);
			}

			public ulong BitByBit(byte[] p)
			{
				int i;
				ulong j, c, bit;
				ulong crc = crcinit_nondirect;

				for (i = 0; i < p.Length; i++)
				{

					c = p[i];
					if (refin != 0)
					{
						c = Reflect(c, 8);
					}

					for (j = 0x80; j != 0; j >>= 1)
					{
						bit = crc & crchighbit;
						crc <<= 1;
						if ((c & j) != 0) crc |= 1;
						if (bit != 0) crc ^= polynom;
					}
				}

				// Appends order zero bits so that the last data bits are fully divided.
				for (i = 0; i < order; i++)
				{
					bit = crc & crchighbit;
					crc <<= 1;
					if (bit != 0) crc ^= polynom;
				}

				if (refout != 0)
					crc = Reflect(crc, order);
				crc ^= crcxor;
				crc &= crcmask;

				return (crc);
			}

			public ulong BitByBitFast(byte[] p)
			{
				int i;
				ulong j, c, bit;
				ulong crc = crcinit_direct;

				for (i = 0; i < p.Length; i++)
				{

					c = p[i];
					if (refin != 0)
					{
						c = Reflect(c, 8);
					}

					for (j = 0x80; j > 0; j >>= 1)
					{
						bit = crc & crchighbit;
						crc <<= 1;
						if ((c & j) > 0) bit ^= crchighbit;
						if (bit > 0) crc ^= polynom;
					}
				}

				if (refout > 0)
					crc = Reflect(crc, order);
				crc ^= crcxor;
				crc &= crcmask;

				return (crc);
			}

			/// <summary>
			/// Uses fixed CCITT settings with init 0xFFFF and ignores the fields chosen in the
			/// constructor.
			/// </summary>
			public ushort CalcCRCITT(byte[] p)
			{
				uint crc = 0xffff;

				for (int i = 0; i < p.Length; i++)
				{
					uint temp = p[i];
					temp <<= 8;
					for (int b = 0; b < 8; b++)
					{
						if (((crc ^ temp) & 0x8000) != 0)
						{
							crc = (crc << 1) ^ 0x1021;
						}
						else
						{
							crc = (crc << 1);
						}

						temp = temp << 1;
					}
				}

				return (ushort)crc;
			}

			ulong Reflect(ulong crc, int bitnum)
			{
				// Reflects CRC bits in the lookup table
				ulong i, j = 1, crcout = 0;

				// Reverses the low bitnum bits and drops the rest, e.g. Reflect(0x01, 8) is 0x80.
				for (i = (ulong)1 << (bitnum - 1); i != 0; i >>= 1)
				{
					if ((crc & i) != 0) crcout |= j;
					j <<= 1;
				}
				return (crcout);
			}

			void GenerateCRCTable()
			{
				// generate a table value for all 256 possible byte values
				for (int i = 0; i < 256; i++)
				{
					ulong bit;
					ulong c = (ulong)i;
					if (refin != 0)
					{
						c = Reflect(c, 8);
					}
					c <<= (order - 8);

					for (int j = 0; j < 8; j++)
					{
						bit = c & crchighbit;
						c <<= 1;
						if (bit != 0) c ^= polynom;
					}
					// Reflected inputs need a reflected table to match the right-shifting loops in
					// TableFast and Table.
					if (refin != 0) c = Reflect(c, order);
					c &= crcmask;
					crctab[i] = c;
				}
			}

		}

		#endregion

		#region Metatag accessors

		/// <summary>
		/// Holds one KEY=value comment. Keys may repeat, so the entries are kept as a list rather
		/// than a map.
		/// </summary>
		private class UserComment
		{
			private string key, value;

			public UserComment(string key, string value)
			{
				this.key = key;
				this.value = value;
			}

			public string Key
			{
				get {return key;}
				set	{key = value;}
			}

			public string Value
			{
				get {return value;}
				set {this.value = value;}
			}
		}

		/// <summary>
		/// Concatenates all existing tags of type 'key' into one string separated by "; "
		/// </summary>
		/// <param name="key">The key to search for</param>
		private string GetValuesAsList(string key)
		{
			StringBuilder sb = new StringBuilder();

			foreach (UserComment v in data)
			{
				// Field names are case-insensitive in Vorbis comments, so an "artist" entry is
				// matched by "ARTIST".
				if (String.Compare(v.Key, key, true) == 0)
				{
					sb.Append(v.Value);
					sb.Append("; ");
				}
			}

			// Removes the trailing "; ", e.g. ARTIST entries "A" and "B" give "A; B". No match
			// gives "".
			if (sb.Length >= 2) return sb.ToString().Substring(0, sb.Length-2);
			else return sb.ToString();
		}

		/// <summary>
		/// Destroys all existing tags of type 'key' and replaces them with one version that includes all of the new values
		/// </summary>
		/// <param name="key">The key to search for</param>
		/// <param name="value">The new value for the key</param>
		private void SetValueFromList(string key, string value)
		{
			//Remove all existing values for the key
			for (int i = 0; i < data.Count; )
			{
				UserComment v = (UserComment)data[i];
				// The index is only advanced when nothing is removed, because Remove shifts the
				// later entries down.
				if (String.Compare(v.Key, key, true) == 0) data.Remove(v); 
				else i++;
			}

			//Split the string value into separate user comment entries
			string[] values = Regex.Split(value, "; ");
			foreach (string part in values)
				data.Add(new UserComment(key, part));
		}

		public string Artist	
		{
			get {return GetValuesAsList("ARTIST");}
			set	{SetValueFromList("ARTIST", value);}
		}

		public string Title	
		{
			get {return GetValuesAsList("TITLE");}
			set	{SetValueFromList("TITLE", value);}
		}

		public string Album	
		{
			get {return GetValuesAsList("ALBUM");}
			set	{SetValueFromList("ALBUM", value);}
		}

		public string Comment	
		{
			// Unlike the other keys this one is stored mixed case.
			get {return GetValuesAsList("Comment");}
			set	{SetValueFromList("Comment", value);}
		}

		public string Year	
		{
			get {return GetValuesAsList("DATE");}
			set	{SetValueFromList("DATE", value);}
		}

		public string Track	
		{
			get {return GetValuesAsList("TRACKNUMBER");}
			set	{SetValueFromList("TRACKNUMBER", value);}
		}

		public string Genre
		{
			get {return GetValuesAsList("GENRE");}
			set	{SetValueFromList("GENRE", value);}
		}

		#endregion
	}
}
