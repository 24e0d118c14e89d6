/*
 * Finds and parses the first valid ID3v2 tag in a file, turns its frames into an editable list and
 * writes them back. ReadTag scans the file for a valid 10-byte header and records the tag's offset
 * and size in tagStart and tagLength. It then builds one ID3v2Frame per frame and undoes
 * unsynchronisation. Frame and extended-header constructors read parent.header.Version, tagStart
 * and tagLength, so those must be set before any frame is read. The string properties go through
 * LookupString, SetString and the comment methods, and they add a frame when it is missing.
 * WriteTag rebuilds the tag with AssembleTag, either in the old tag's space or by rewriting the
 * whole file.
 */
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Collections;

namespace ID3Sync.IO
{
	public class ID3v2:IMetaParser
	{
		/// <summary>
		/// The numeric values are the encoding byte stored as the first data byte of text and
		/// comment frames; SetString and SetComment write them with a plain cast, and any value
		/// other than 1 to 3 decodes as ASCII in DecodeString.
		/// </summary>
		public enum TextEncoding { ASCII=0, UTF16=1, UTF16BE=2, UTF8=3 }
		
		/// <summary>
		/// Holds the fields of the 10-byte tag header: version, revision, flags and the content
		/// size, which excludes the header itself.
		/// </summary>
		class ID3v2Header
		{
			private byte version;
			private byte revision;
			private byte flags;
			/// <summary>
			/// Content size decoded from four bytes carrying 7 bits each, so it ranges from 0 to
			/// 2^28-1.
			/// </summary>
			private int tagLength;
			private ID3v2 parent;

			/// <summary>
			/// Used when the file has no tag: version 3, revision 0, no flags and size 0, filled in
			/// later by AssembleTag.
			/// </summary>
			public ID3v2Header(ID3v2 parent)
			{
				this.version = 3;
				this.parent = parent;
			}

			/// <summary>
			/// Reads exactly 10 bytes from the current position; a short read or invalid values
			/// throw ID3v2Exception, which ReadTag catches to keep scanning.
			/// </summary>
			public ID3v2Header(ID3v2 parent, System.IO.FileStream fs)
			{
				byte[] header = new byte[10];
				if(fs.Read(header, 0, 10)!=10)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2Header"));
				}
				this.parent = parent;

				// Requires the three magic bytes, a major version of at most 4, revision 0, and
				// size bytes below 0x80, as each carries only 7 bits.
				if(header[0]!=0x49 || header[1]!=0x44 || header[2]!=0x33 || header[3]>0x04 || header[4]!=0x00 || header[6]>=0x80 || header[7]>=0x80 || header[8]>=0x80 || header[9]>=0x80) //Check for valid values in header
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2HeaderInvalid"));
				}

				this.version = header[3];
				this.revision = header[4];
				this.flags = header[5];
				
				byte[] length = new byte[4];
				System.Array.Copy(header, 6, length, 0, 4);
				// Most significant byte first, 7 bits each: size bytes 00 00 02 01 give 2<<7 | 1 =
				// 257.
				for(int i=0; i<4; i++)
				{
					int thisByte;
					thisByte = length[i] & 0x7F;
					thisByte <<= (3-i)*7;
					this.tagLength |= thisByte;
				}
			}

			/// <summary>
			/// The flag properties set or clear one bit of the flags byte and leave the other bits
			/// as they are.
			/// </summary>
			public bool Unsynchronisation //Field a
			{
				get
				{
					return (this.flags & 0x80) > 0;
				}

				set
				{
					if(value)
					{
						this.flags |= 0x80; // Set bit
					}
					else
					{
						this.flags = (byte)(this.flags & ~0x80); // Clear bit
					}
				}
			}

			public bool ExtendedHeader //Field b
			{
				get
				{
					return (this.flags & 0x40) > 0;
				}

				set
				{
					if(value)
					{
						this.flags |= 0x40; // Set bit
					}
					else
					{
						this.flags = (byte)(this.flags & ~0x40); // Clear bit
					}
				}
			}

			public bool Footer //Field d
			{
				get
				{
					return (this.flags & 0x10) > 0;
				}

				set
				{
					if(value)
					{
						this.flags |= 0x10; // Set bit
					}
					else
					{
						this.flags = (byte)(this.flags & ~0x10); // Clear bit
					}
				}
			}

			/// <summary>
			/// Set by AssembleTag to tagLength minus 10 just before GetHeader runs.
			/// </summary>
			public int ContentLength
			{
				get
				{
					return this.tagLength;
				}

				set
				{
					this.tagLength = value;
				}
			}

			public byte Version
			{
				get
				{
					return this.version;
				}

				set
				{
					this.version = value;
				}
			}

			/// <summary>
			/// Builds the header from the current fields, encoding the size the same 7-bit way it
			/// was read.
			/// </summary>
			public byte[] GetHeader()
			{
				byte[] header = new byte[10];
				header[0] = 0x49;
				header[1] = 0x44;
				header[2] = 0x33;
				header[3] = this.version;
				header[4] = this.revision;
				header[5] = this.flags;

				byte[] length = new byte[4];
				// 257 becomes 00 00 02 01; bits of a size above 2^28-1 are dropped.
				for(int i=0; i<4; i++)
				{
					int thisByte = this.tagLength >> i*7;
					length[3-i] = (byte)(thisByte & 0x7F);
				}
				System.Array.Copy(length, 0, header, 6, 4);

				return header;
			}
		}//ID3v2Header

		/// <summary>
		/// Reads the extended header into a byte array; AssembleTag does not write it, and WriteTag
		/// clears the flag.
		/// </summary>
		class ID3v2ExtendedHeader
		{
			private int headerLength;
			private byte[] header;
			private ID3v2 parent;

			public ID3v2ExtendedHeader(ID3v2 parent, System.IO.Stream fs)
			{
				byte[] tempLength = new byte[4];
				if(fs.Read(tempLength, 0, 4)!=4)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2ExtHeaderRead"));
				}
				this.parent = parent;
				this.headerLength = parent.ConvertLengthToInt(tempLength);
				
				// Below version 4 the stored size leaves out its own 4 size bytes, so they are
				// added to get the full length.
				if(parent.header.Version<4)
				{
					this.headerLength += 4;
				}

				// A size below 4 or larger than the tag content is rejected before any buffer is
				// allocated.
				if(this.headerLength < 4 || this.headerLength > parent.header.ContentLength)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2ExtHeaderRead"));
				}

				this.header = new byte[this.headerLength];
				// Steps back over the size bytes so the stored array holds the whole extended
				// header, and the stream ends up at the first frame.
				fs.Seek(-4, SeekOrigin.Current);
				if(fs.Read(this.header, 0, this.headerLength)!=this.headerLength)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2ExtHeaderRead"));
				}
			}
		}

		/// <summary>
		/// One frame: a 4-byte name, data length, data, and two flag bytes that are always kept in
		/// the version 4 bit layout the flag properties read.
		/// </summary>
		class ID3v2Frame
		{
			private byte[] name;
			private int frameLength;
			private byte statusFlags;
			private byte formatFlags;
			private byte[] data;
			private ID3v2 parent;

			/// <summary>
			/// Takes the first four characters of name, each cast to a byte, so a shorter name
			/// throws; the frame starts with empty data and all flags clear.
			/// </summary>
			public ID3v2Frame(ID3v2 parent, string name)
			{
				this.Data = new byte[0];
				this.name = new byte[4];
				this.name[0] = (byte)name[0];
				this.name[1] = (byte)name[1];
				this.name[2] = (byte)name[2];
				this.name[3] = (byte)name[3];
				this.parent = parent;
			}

			public ID3v2Frame(ID3v2 parent, System.IO.Stream fs)
			{
				// A zero byte (padding) or end of stream (-1) means no more frames; ReadTag ends
				// the frame loop on ID3v2PaddingException.
				if(fs.ReadByte()<=0)
				{
					throw new ID3v2PaddingException(Resource.GetString("exId3v2Padding"));
				}
				// Steps back over the peeked byte so the name is read from the frame's first byte.
				fs.Seek(-1, System.IO.SeekOrigin.Current);

				this.parent = parent;
				// Versions 3 and 4 use a 10-byte frame header with flags; older tags use a 6-byte
				// header with no flags.
				if(this.parent.header.Version>=3)
				{
					this.ReadVersion3Tag(fs);
				}
				else
				{
					this.ReadVersion2Tag(fs);
				}
			}

			private void ReadVersion3Tag(System.IO.Stream fs)
			{
				this.name = new byte[4];
				if(fs.Read(this.name, 0, 4)!=4)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2FrameHeadRead"));
				}
			
				byte[] frameLength = new byte[4];
				if(fs.Read(frameLength, 0, 4)!=4)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2FrameHeadRead"));
				}
				// The four length bytes are decoded as a plain 32-bit number below version 4 and
				// as 7-bit groups in version 4.
				this.frameLength = this.parent.ConvertLengthToInt(frameLength);
	
				byte[] flags = new byte[2];
				if(fs.Read(flags, 0, 2)!=2)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2FrameHeadRead"));
				}
				this.statusFlags = flags[0];
				this.formatFlags = flags[1];
				// Version 3 keeps the same flags in other bits; they are held in the version 4
				// layout that the flag properties read, and GetFrame puts them back.
				if(this.parent.header.Version==3)
				{
					this.statusFlags = (byte)((flags[0] >> 1) & 0x70);
					// Example: a version 3 format byte of 0xA0 becomes ((0xA0>>4)&0x0C) |
					// ((0xA0<<1)&0x40) = 0x08 | 0x40 = 0x48, that is Compression and Grouping.
					this.formatFlags = (byte)(((flags[1] >> 4) & 0x0C) | ((flags[1] << 1) & 0x40));
				}
				
				// Rejects a negative length, which a version 3 length with its top bit set decodes
				// to, and data that would end past tagLength when measured as stream position
				// minus tagStart.
				if(this.frameLength<0 || fs.Position + this.frameLength - this.parent.tagStart > this.parent.tagLength)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2InvalidFrameLength"));
				}
				this.data = new byte[this.frameLength];
				if(fs.Read(this.data, 0, this.frameLength)!=this.frameLength)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2FrameDataRead"));
				}
			}

			/// <summary>
			/// A 3-byte name and a 3-byte length, with no flags, so both flag bytes stay zero.
			/// </summary>
			private void ReadVersion2Tag(System.IO.Stream fs)
			{
				byte[] oldName = new byte[3];
				if(fs.Read(oldName, 0, 3)!=3)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2FrameHeadRead"));
				}

				byte[] frameLength = new byte[4];
				// The length goes into bytes 1 to 3 with byte 0 left zero, and the version 2
				// header makes ConvertLengthToInt treat it as a 24-bit big-endian number.
				if(fs.Read(frameLength, 1, 3)!=3)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2FrameHeadRead"));
				}
				this.frameLength = this.parent.ConvertLengthToInt(frameLength);

				if(this.frameLength<0 || fs.Position + this.frameLength - this.parent.tagStart > this.parent.tagLength)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2InvalidFrameLength"));
				}
				// Data is read before the name is checked, so an unknown frame is still consumed
				// and the stream stays at the next frame.
				this.data = new byte[this.frameLength];
				if(fs.Read(this.data, 0, this.frameLength)!=this.frameLength)
				{
					throw new ID3v2Exception(Resource.GetString("exId3v2FrameDataRead"));
				}

				// Seven names are mapped to their four-letter forms; any other throws
				// ID3v2ConvertException, and ReadTag skips that frame and goes on.
				switch(System.Text.Encoding.ASCII.GetString(oldName, 0, 3))
				{
					case "TT2":
						this.name = System.Text.Encoding.ASCII.GetBytes("TIT2");
						break;
					case "TAL":
						this.name = System.Text.Encoding.ASCII.GetBytes("TALB");
						break;
					case "TP1":
						this.name = System.Text.Encoding.ASCII.GetBytes("TPE1");
						break;
					case "TYE":
						this.name = System.Text.Encoding.ASCII.GetBytes("TYER");
						break;
					case "TRK":
						this.name = System.Text.Encoding.ASCII.GetBytes("TRCK");
						break;
					case "COM":
						this.name = System.Text.Encoding.ASCII.GetBytes("COMM");
						break;
					case "TCO":
						this.name = System.Text.Encoding.ASCII.GetBytes("TCON");
						break;
					default:
						throw new ID3v2ConvertException(Resource.GetString("exId3v2UnknownTag"));
				}
			}

			public string Name
			{
				get
				{
					return System.Text.Encoding.ASCII.GetString(this.name);
				}
			}

			public byte[] Data
			{
				get
				{
					return this.data;
				}
				// Setting data also sets frameLength, so ContentLength and GetFrame always match
				// the new array.
				set
				{
					this.data = value;
					this.frameLength = this.data.Length;
				}
			}

			/// <summary>
			/// Always produces a 10-byte header plus data with the 4-byte name; AssembleTag raises
			/// a version 2 tag to 3 before calling this.
			/// </summary>
			public byte[] GetFrame()
			{
				byte[] frame = new byte[10+this.frameLength];
				System.Array.Copy(this.name, 0, frame, 0, 4);
				byte[] length = this.parent.ConvertLengthToByteA(this.frameLength);
				System.Array.Copy(length, 0, frame, 4, 4);
				frame[8] = this.statusFlags;
				frame[9] = this.formatFlags;
				// Reverses the version 3 mapping in ReadVersion3Tag: a held format byte of 0x48
				// becomes 0x80 | 0x20 = 0xA0 again; in version 4 the bytes are written as held.
				if(this.parent.header.Version==3)
				{
					frame[8] = (byte)((this.statusFlags << 1) & 0xE0);
					frame[9] = (byte)(((this.formatFlags << 4) & 0xC0) | ((this.formatFlags >> 1) & 0x20));
				}
				System.Array.Copy(this.data, 0, frame, 10, this.frameLength);
				return frame;
			}

			public int ContentLength
			{
				get
				{
					return this.frameLength;
				}
			}

			/// <summary>
			/// Frames with this bit set are left out of the size in WriteTag and out of the bytes
			/// in AssembleTag.
			/// </summary>
			public bool TagAlterDiscard //Field a
			{
				get
				{
					return (this.statusFlags & 0x40) > 0;
				}

				set
				{
					if(value)
					{
						this.statusFlags |= 0x40; // Set bit
					}
					else
					{
						this.statusFlags = (byte)(this.statusFlags & ~0x40); // Clear bit
					}
				}
			}

			public bool FileAlterDiscard //Field b
			{
				get
				{
					return (this.statusFlags & 0x20) > 0;
				}

				set
				{
					if(value)
					{
						this.statusFlags |= 0x20; // Set bit
					}
					else
					{
						this.statusFlags = (byte)(this.statusFlags & ~0x20); // Clear bit
					}
				}
			}

			public bool ReadOnly //Field c
			{
				get
				{
					return (this.statusFlags & 0x10) > 0;
				}

				set
				{
					if(value)
					{
						this.statusFlags |= 0x10; // Set bit
					}
					else
					{
						this.statusFlags = (byte)(this.statusFlags & ~0x10); // Clear bit
					}
				}
			}

			public bool Grouping //Field h
			{
				get
				{
					return (this.formatFlags & 0x40) > 0;
				}

				set
				{
					if(value)
					{
						this.formatFlags |= 0x40; // Set bit
					}
					else
					{
						this.formatFlags = (byte)(this.formatFlags & ~0x40); // Clear bit
					}
				}
			}
			
			public bool Compression //Field k
			{
				get
				{
					return (this.formatFlags & 0x08) > 0;
				}

				set
				{
					if(value)
					{
						this.formatFlags |= 0x08; // Set bit
					}
					else
					{
						this.formatFlags = (byte)(this.formatFlags & ~0x08); // Clear bit
					}
				}
			}

			public bool Encryption //Field m
			{
				get
				{
					return (this.formatFlags & 0x04) > 0;
				}

				set
				{
					if(value)
					{
						this.formatFlags |= 0x04; // Set bit
					}
					else
					{
						this.formatFlags = (byte)(this.formatFlags & ~0x04); // Clear bit
					}
				}
			}

			public bool Unsynchronisation //Field n
			{
				get
				{
					return (this.formatFlags & 0x02) > 0;
				}

				set
				{
					if(value)
					{
						this.formatFlags |= 0x02; // Set bit
					}
					else
					{
						this.formatFlags = (byte)(this.formatFlags & ~0x02); // Clear bit
					}
				}
			}

			public bool DataLengthIndicator //Field p
			{
				get
				{
					return (this.formatFlags & 0x01) > 0;
				}

				set
				{
					if(value)
					{
						this.formatFlags |= 0x01; // Set bit
					}
					else
					{
						this.formatFlags = (byte)(this.formatFlags & ~0x01); // Clear bit
					}
				}
			}
		}

		private const TextEncoding DefaultEncoding=TextEncoding.UTF16;
		private const int DefaultPadding=1024; //Number of extra bytes to allocate for the tag upon save

		private string filename;
		private ID3v2Header header;
		private ID3v2ExtendedHeader extHeader;
		private ArrayList frames;

		/// <summary>
		/// Size in the file of the whole tag: the 10-byte header, the content and a 10-byte footer
		/// when one was flagged; 0 when there is none.
		/// </summary>
		private int tagLength;
		/// <summary>
		/// File offset of the tag's first header byte.
		/// </summary>
		private int tagStart;
		/// <summary>
		/// False when no valid header was found; WriteTag then always rewrites the file.
		/// </summary>
		private bool tagExists;


		/// <summary>
		/// The tag is read at once, so errors from opening the file come out of the constructor.
		/// </summary>
		public ID3v2(string filename)
		{
			this.filename = filename;
			this.ReadTag();
		}

		/// <summary>
		/// Big-endian decode that depends on the tag version: 00 00 01 00 gives 256 below version 4
		/// and 128 in version 4, where each byte carries 7 bits.
		/// </summary>
		private int ConvertLengthToInt(byte[] length)
		{
			int iLength = 0;
			for(int i=0; i<4; i++)
			{
				int thisByte;
				if(this.header.Version<4)
				{
					thisByte = length[i] << (3-i)*8; //In ID3v2.3 the frame length is a 32bit integer
				}
				else
				{
					thisByte = length[i] & 0x7F; //In ID3v2.4, bit 7 of each byte in the frame length is unused
					thisByte <<= (3-i)*7;
				}
				iLength |= thisByte;
			}
			return iLength;
		}

		/// <summary>
		/// Inverse of ConvertLengthToInt for the same version: 256 gives 00 00 01 00 below version
		/// 4 and 00 00 02 00 in version 4.
		/// </summary>
		private byte[] ConvertLengthToByteA(int length)
		{
			byte[] bLength = new byte[4];
			for(int i=0; i<4; i++)
			{
				if(this.header.Version<4)
				{
					int thisByte = length >> i*8; //In ID3v2.3 the frame length is a 32bit integer
					bLength[3-i] = (byte)thisByte;
				}
				else
				{
					int thisByte = length >> i*7;
					bLength[3-i] = (byte)(thisByte & 0x7F); //In ID3v2.4, bit 7 of each byte in the frame length is unused
				}
			}
			return bLength;
		}

		/// <summary>
		/// Removes each 0x00 byte that directly follows 0xFF, so FF 00 E0 becomes FF E0; the result
		/// is never longer than the input.
		/// </summary>
		private static byte[] DeUnsynchronize(byte[] data)
		{
			byte[] deUnsync = new byte[data.Length];
			byte lastByte = 0x00;
			int newLength=0;
			foreach(byte thisByte in data)
			{
				// lastByte is the input byte, kept or not, so FF 00 00 gives FF 00: the second
				// zero follows a zero.
				if((lastByte != 0xFF) || (thisByte != 0x00))
				{
					deUnsync[newLength]=thisByte;
					newLength++;
				}
				lastByte=thisByte;
			}
			byte[] returnData = new byte[newLength];
			System.Array.Copy(deUnsync, 0, returnData, 0, newLength);
			return returnData;
		}

///// BEGIN METHODS EXPOSED TO MID-TIER

		///// BEGIN LOW-LEVEL ID3v2 TAG METHODS
		public void ReadTag()
		{
			// Opens the file read-only and reads byte by byte, keeping the last three bytes to
			// find the magic bytes anywhere in the file, not only at offset 0.
			using(System.IO.FileStream fs = new System.IO.FileStream(this.filename, System.IO.FileMode.Open, System.IO.FileAccess.Read))
			{
				//Identify Header
				int[] headerIdent = new int[3];
				// Slots 0 and 1 start as zero, and slot 2 takes each new byte until end of file.
				while((headerIdent[2]=fs.ReadByte())!=-1)
				{
					if(headerIdent[0]==0x49 && headerIdent[1]==0x44 && headerIdent[2]==0x33)
					{
					
						// Goes back to the first magic byte so the header constructor reads all 10
						// bytes.
						fs.Seek(-3, SeekOrigin.Current);
						try
						{
							this.header = new ID3v2Header(this, fs);
							break;
						}
						catch(ID3v2Exception)
						{
							// The header read failed, so header is cleared and the byte scan goes
							// on from the moved position.
							fs.Seek(3, SeekOrigin.Current);
							this.header = null;
						}
					}
					headerIdent[0] = headerIdent[1];
					headerIdent[1] = headerIdent[2];
				}

				this.frames = new ArrayList();
				
				if(this.header != null)
				{
					// The header constructor has just consumed 10 bytes, so the tag starts 10
					// bytes before the current position.
					this.tagStart = (int)fs.Position-10;
					// A content size of 1000 without a footer gives tagLength 1010.
					this.tagLength = 10 + this.header.ContentLength + (this.header.Footer ? 10 : 0);
					this.tagExists = true;

					System.IO.Stream inputStream;

					// For version 3 and below, unsynchronisation covers the whole tag, so the
					// content is read in one go, decoded and parsed from memory; version 4 handles
					// it per frame further on.
					if(this.header.Version<=3 && this.header.Unsynchronisation)
					{
						byte[] data = new byte[this.header.ContentLength];
						fs.Read(data, 0, this.header.ContentLength);
						data = DeUnsynchronize(data);
						inputStream = new MemoryStream(data);
					}
					else
					{
						inputStream = fs;
					}

					// Read from the same stream as the frames, so after it the stream sits at the
					// first frame.
					if(this.header.ExtendedHeader)
					{
						this.extHeader = new ID3v2ExtendedHeader(this, inputStream);
					}

					// A tag decoded into memory has already been read from fs, so the position
					// is then taken in the decoded copy, which starts after the 10-byte header.
					while((inputStream == fs ? fs.Position - this.tagStart : inputStream.Position + 10) < this.tagLength) //Read frames until tag is read
					{
						try
						{
							// Padding ends the loop, an unknown version 2 frame is skipped, and
							// any other frame error shows a warning and stops reading, keeping the
							// frames already read.
							ID3v2Frame newFrame = new ID3v2Frame(this, inputStream);
							// In version 4, both the tag flag and each frame's own flag mean that
							// frame's data is decoded here, and the frame flag is cleared because
							// its data is now plain.
							if(this.header.Version==4)
							{
								if(this.header.Unsynchronisation || newFrame.Unsynchronisation)
								{
									newFrame.Data = DeUnsynchronize(newFrame.Data);
									newFrame.Unsynchronisation = false;
								}
							}
							frames.Add(newFrame);
						}
						catch(ID3v2PaddingException)
						{
							break;
						}
						catch(ID3v2ConvertException)
						{}
						catch(ID3v2Exception e)
						{
							MessageBox.Show(Resource.GetString("errId3v2Parse")+"\n"+e.Message, Resource.GetString("errTitId3v2"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
							break;
						}
					}

					// Closes only the in-memory copy; the file stream is closed by the using
					// block.
					if(this.header.Version==3 && this.header.Unsynchronisation)
					{
						inputStream.Close();
					}

					// The frames now hold decoded data and writing never applies unsynchronisation
					// again, so the flag must not be written back.
					this.header.Unsynchronisation=false;
				}
				else
				{
					// No tag found: defaults mean WriteTag will place a new tag at the start of
					// the file.
					this.header = new ID3v2Header(this);
					this.frames = new ArrayList();
					this.tagExists = false;
					this.tagStart = 0;
					this.tagLength = 0;
				}
			}
		}

		private byte[] ReadMP3()
		{
			// Returns the file's bytes without the old tag, so the buffer is the file size minus
			// tagLength.
			FileInfo fi = new FileInfo(this.filename);
			long len = fi.Length;
			byte[] data = new byte[fi.Length - this.tagLength];
			using(FileStream fs = new FileStream(this.filename, FileMode.Open))
			{
				long c=0;
				// Keeps each byte outside [tagStart, tagStart + tagLength); with no tag every byte
				// is kept.
				for(long i=0;i<len;i++)
				{
					byte thisByte = (byte)fs.ReadByte();
					if(!this.tagExists || i<this.tagStart || i>=this.tagStart+this.tagLength)
					{
						data[c++] = thisByte;
					}
				}
			}
			return data;
		}

		private byte[] AssembleTag()
		{
			// The header size covers everything after the 10-byte header, frames and padding, so
			// the tag fills exactly tagLength bytes.
			this.header.ContentLength = this.tagLength-10; //Subtracting tag header length
			byte[] tag = new byte[this.tagLength];
			// Frames are always written with 10-byte headers, which version 2 does not use.
			if(this.header.Version==2)
			{
				this.header.Version=3;
			}
			System.Array.Copy(this.header.GetHeader(), 0, tag, 0, 10);
			int framePtr=10;
			// Frames are placed one after another from offset 10; the caller must have checked
			// that they fit in tagLength.
			foreach(ID3v2Frame frame in this.frames)
			{
					if(!frame.TagAlterDiscard)
					{
						System.Array.Copy(frame.GetFrame(), 0, tag, framePtr, frame.GetFrame().Length);
						framePtr += frame.GetFrame().Length;
					}
			}
			// Bytes after the last frame are set to zero as padding; an old footer's 10 bytes
			// become padding too, as WriteTag has cleared Footer.
			for(; framePtr<this.tagLength; framePtr++)
			{
				tag[framePtr]=0;
			}
			return tag;
		}

		public void WriteTag()
		{
			// AssembleTag writes neither an extended header nor a footer, so the flags must say
			// so.
			this.header.ExtendedHeader=false;
			this.header.Footer=false;

			int tagLength = 0;
			// Needed size: 10 header bytes for each frame that is kept, plus its data, plus 10 for
			// the tag header.
			foreach(ID3v2Frame thisFrame in this.frames)
			{
				if(!thisFrame.TagAlterDiscard) //If frame is unknown or discarded by client
				{
					tagLength += 10; //10 Bytes for each frame header
					tagLength += thisFrame.ContentLength;
				}
			}
			tagLength+=10; //Add 10 bytes for tag header (footer disabled)

			// When the frames fit the existing space, the tag is overwritten in place with its old
			// length, so the rest of the file does not move.
			if(this.tagExists && tagLength<=this.tagLength)
			{
				byte[] tag = this.AssembleTag();
				using (FileStream fs = new FileStream(this.filename, FileMode.Open))
				{
					fs.Seek(this.tagStart, SeekOrigin.Begin);
					fs.Write(tag, 0, this.tagLength);
				}
			}
			else
			{
				// The old tag is cut out first, while tagStart and tagLength still describe it.
				byte[] mp3 = this.ReadMP3();
				// Example: frames of 50 and 30 bytes need 10+50+10+30+10 = 110, so the new tag is
				// 110 + 1024 = 1134 bytes.
				this.tagLength = tagLength + ID3v2.DefaultPadding;
				this.tagStart = 0;
				this.tagExists = true;
				byte[] tag = this.AssembleTag();
				using(FileStream fs = new FileStream(this.filename, FileMode.Open))
				{
					// The new content is longer than the old file, since the tag grew or there was
					// none, so no old bytes remain past the end.
					fs.Write(tag, 0, tag.Length);
					fs.Write(mp3, 0, mp3.Length);
				}
			}
		}

		//Decodes the specified string based on the given TextEncoding
		private static string DecodeString(ID3v2.TextEncoding encoding, byte[] data, int offset, int length)
		{
			// length is an end index into data; ASCII and UTF8 drop one trailing zero. Example,
			// UTF16 from offset 0 with end 6 over FF FE 61 00 00 00: the terminator makes the end
			// 5, the byte order mark moves offset to 2, the odd count makes the end 4, and the
			// result is "a".
			System.Text.Encoding enc;
			switch(encoding)
			{
				case ID3v2.TextEncoding.UTF16:
					// The parameter named length is treated as an end index in data, not as a
					// count; the final GetString uses length minus offset. A terminator is two
					// zero bytes, or a single one in some files: one is trimmed here, and an odd
					// byte left over is the rest of it.
					if(length>1 && data[length-1]==0x00 && data[length-2]==0x00) //Unicode strings are terminated by 2 bytes of 0x00
					{
						length--;
					}
					// A byte order mark of either order is skipped. The decoder is built with the
					// matching byte order.
					bool bigEndian = data.Length > offset+1 && data[offset]==0xFE && data[offset+1]==0xFF;
					if(bigEndian || data.Length > offset+1 && data[offset]==0xFF && data[offset+1]==0xFE) //Unicode strings begin with a BOM marker
					{
						offset+=2;
					}
					if(((length-offset) & 1) == 1) length--;
					enc = new System.Text.UnicodeEncoding(bigEndian, true);
					break;
				case ID3v2.TextEncoding.UTF16BE:
					if(length>1 && data[length-1]==0x00 && data[length-2]==0x00) //Unicode strings are terminated by 2 bytes of 0x00
					{
						length--;
					}
					// No byte order mark is looked for here; the text is always read big-endian.
					if(((length-offset) & 1) == 1) length--;
					enc = new System.Text.UnicodeEncoding(true, false);
					break;
				case ID3v2.TextEncoding.UTF8:
					if(length>0 && data[length-1]==0x00) //ASCII and UTF8 strings are terminated by 1 byte of 0x00
					{
						length--;
					}
					enc = System.Text.Encoding.UTF8;
					break;
				default: // ASCII
					if(length>0 && data[length-1]==0x00) //ASCII and UTF8 strings are terminated by 1 byte of 0x00
					{
						length--;
					}
					enc = System.Text.Encoding.ASCII;
					break;
			}
			// An end before offset, as with an empty field, gives an empty string instead of a
			// negative count.
			return enc.GetString(data, offset, (length-offset>=0 ? length-offset : 0));
		}

		//Encodes a given string into an ID3v2 encoded string with its preamble and terminating null bytes
		private static byte[] EncodeString(ID3v2.TextEncoding encoding, string str)
		{
			// Result layout: the encoding's preamble, the encoded text, then a zero terminator of
			// two bytes for UTF16 and UTF16BE and one byte otherwise.
			System.Text.Encoding enc;
			int nullBytes;
			switch(encoding)
			{
				case ID3v2.TextEncoding.UTF16:
					// Little-endian with a byte order mark as its preamble; UTF16BE below gives no
					// preamble.
					enc = new System.Text.UnicodeEncoding(false, true);
					nullBytes=1;
					break;
				case ID3v2.TextEncoding.UTF16BE:
					enc = new System.Text.UnicodeEncoding(true, false);
					nullBytes=1;
					break;
				case ID3v2.TextEncoding.UTF8:
					enc = System.Text.Encoding.UTF8;
					nullBytes=0;
					break;
				default: // ASCII
					enc = System.Text.Encoding.ASCII;
					nullBytes=0;
					break;
			}

			// Whatever preamble the encoding reports is written first; ASCII has none.
			byte[] bom = enc.GetPreamble();
			int byteCount = enc.GetByteCount(str);
			// The buffer holds the preamble, the encoded text, and a terminator of 1 + nullBytes
			// zero bytes. For example, UTF16 "ab" takes 2 + 4 + 2 = 8 bytes, and UTF16 "" takes
			// 2 + 0 + 2 = 4 bytes.
			byte[] retStr = new byte[byteCount+bom.Length+1+nullBytes];
			System.Array.Copy(bom, 0, retStr, 0, bom.Length);
			// The terminator bytes are never written: they stay zero from the array allocation.
			enc.GetBytes(str, 0, str.Length, retStr, bom.Length);
			return retStr;
		}

		///// BEGIN ID3v2 TAG LOGIC METHODS

		//Used for converting string genre tag into predefined format
		private static string GenerateID3v2GenreString(string tag)
		{
			// A null genre gives an empty string.
			if(tag == null)
			{
				return "";
			}
			// Genres are split on "; "; each name that equals an ID3v1 genre, ignoring case,
			// becomes "(index)", and the others are kept as written.
			string[] taglist=Regex.Split(tag, "; ");
			StringBuilder genrelist = new StringBuilder();
			foreach(string thisTag in taglist)
			{
				string lookup = thisTag.Trim();
				for (int j = 0; j< ID3v1.GetGenres().Length; j++)
				{
					if (String.Compare(lookup, ID3v1.GetGenres()[j], true) == 0) 
					{
						lookup = "(" + Convert.ToString(j) + ")";
					}
				}
				// Empty pieces are skipped, and each kept piece is followed by a zero separator.
				if(lookup.Length > 0)
				{
					genrelist.Append(lookup);
					genrelist.Append('\0');
				}
			}
			// Removes the last separator, so "Foo; Bar" becomes "Foo\0Bar" when neither is an
			// ID3v1 genre name.
			return genrelist.ToString().Substring(0, (genrelist.Length-1<0 ? 0 : genrelist.Length-1));
		}

		//Parses the genre tag into readable string(s)
		private static string ParseID3v2Genre(string tag)
		{
			// Inverse of GenerateID3v2GenreString: zero-separated pieces are joined with "; ".
			string[] taglist=tag.Split('\0');
			StringBuilder genrelist = new StringBuilder();
			foreach(string thisTag in taglist)
			{
				string writeTag = thisTag;
				// The lazy + makes each match a single "(n)" group of one to three digits.
				MatchCollection matches = Regex.Matches(thisTag, @"(\([0-9]{1,3}\))+?");
				foreach(Match match in matches)
				{
					// A number above 255 makes Convert.ToByte throw OverflowException, which the
					// Genre getter does not catch.
					string thisGenre = ID3v1.GetGenreName(Convert.ToByte(match.Value.Substring(1, match.Value.Length-2)));
					// A name gets "; " after it when the piece holds more than that one reference,
					// so "(17)Foo" becomes the name for 17, then "; Foo".
					if(thisTag.Length!=match.Length)
					{
						thisGenre+="; ";
					}
					writeTag=writeTag.Replace(match.Value, thisGenre);
				}
				genrelist.Append(writeTag.Trim().Length > 0 ? writeTag+"; " : "");
			}
			// Drops the final "; ", or gives an empty string when nothing was appended.
			return genrelist.ToString().Substring(0, (genrelist.Length-2<0 ? 0 : genrelist.Length-2));
		}

///// BEGIN FRAME-BASED PARSER METHODS
		public string LookupString(string name) //Returns contents of a string based on name tag
		{
			// Uses the first frame with this name; later frames with the same name are ignored.
			ID3v2Frame source = null;
			foreach(ID3v2Frame thisFrame in this.frames)
			{
				if(thisFrame.Name==name)
				{
					source=thisFrame;
					break;
				}
			}
			if(source==null)
			{
				throw new ID3v2NoFrameException(Resource.GetString("exId3v2FrameNotExists"));
			}
			// Encrypted or compressed data cannot be read as text, so an empty string is returned.
			if(source.Encryption || source.Compression)
			{
				return "";
			}
			// Skips the version 4 group byte and the 4-byte data length indicator that come before
			// the text.
			int offset = 0;
			if(source.Grouping)
			{
				offset++;
			}
			if(source.DataLengthIndicator)
			{
				offset+=4;
			}
			// The byte after those is the encoding; the frame needs at least that byte or indexing
			// throws.
			ID3v2.TextEncoding encoding = (ID3v2.TextEncoding)source.Data[offset++];
			// The frame length is passed as the end index, so the text runs to the end of the
			// data.
			return DecodeString(encoding, source.Data, offset, source.ContentLength);
		}

		public void SetString(string name, string value, ID3v2.TextEncoding encoding)
		{
			// Like LookupString, only the first frame with this name is changed, and none is
			// added.
			ID3v2Frame source = null;
			foreach(ID3v2Frame thisFrame in this.frames)
			{
				if(thisFrame.Name==name)
				{
					source=thisFrame;
					break;
				}
			}
			if(source==null)
			{
				throw new ID3v2NoFrameException(Resource.GetString("exId3v2FrameNotExists"));
			}
			// Every flag is cleared so the new data is written as plain text that GetFrame can
			// store without changes.
			source.Compression = false;
			source.Encryption = false;
			source.ReadOnly = false;
			source.Grouping = false;
			source.DataLengthIndicator = false;
			source.FileAlterDiscard = false;
			source.TagAlterDiscard = false;
			byte[] data = ID3v2.EncodeString(encoding, value);
			// One encoding byte, then the EncodeString output: UTF16 "ab" gives 1 + 8 = 9 bytes.
			byte[] newData = new byte[data.Length+1];
			newData[0]=(byte)encoding;
			data.CopyTo(newData, 1);
			source.Data = newData;
		}

		public void AddFrame(string name)
		{
			// Adds a frame with empty data; duplicates are not checked, and lookups only see the
			// first one.
			this.frames.Add(new ID3v2Frame(this, name));
		}
///// COMMENT FRAME SPECIFIC
		public string LookupComment(string descriptor, string language)
		{
			// Comment data is an encoding byte, a 3-byte language, a terminated descriptor, then
			// the text; the first readable comment frame matching both language and descriptor is
			// used.
			foreach(ID3v2Frame thisFrame in this.frames)
			{
				if(thisFrame.Name=="COMM" && !thisFrame.Encryption && !thisFrame.Compression)
				{
					int offset=0;
					if(thisFrame.Grouping)
					{
						offset++;
					}
					if(thisFrame.DataLengthIndicator)
					{
						offset+=4;
					}
					ID3v2.TextEncoding encoding = (ID3v2.TextEncoding)thisFrame.Data[offset];
					// The 3 language bytes directly follow the encoding byte.
					string thisLang = System.Text.Encoding.ASCII.GetString(thisFrame.Data, offset+1, 3);
					if(thisLang==language)
					{
						offset+=4;
						int descEnd=0;
						// ASCII and UTF8 descriptors end at the first zero, and descEnd is that
						// zero; UTF16 descriptors end at a zero pair, and descEnd is its second
						// byte.
						for(int i=offset; i<thisFrame.ContentLength; i++)
						{
							if(thisFrame.Data[i]==0x00)
							{
								if(encoding == ID3v2.TextEncoding.ASCII || encoding == ID3v2.TextEncoding.UTF8)
								{
									descEnd=i;
									break;
								}
								else
								{
									// A two-byte terminator starts on a character boundary.
									if((i-offset)%2==0 && i+1<thisFrame.ContentLength && thisFrame.Data[i+1]==0x00)
									{
										descEnd=i+1;
										break;
									}
								}
							}
						}
						// The search starts at offset 4 or more, so 0 only means no terminator was
						// found; the descriptor then runs to the end of the data.
						if(descEnd==0)
						{
							descEnd=thisFrame.ContentLength;
						}
						string thisDesc = ID3v2.DecodeString(encoding, thisFrame.Data, offset, descEnd);
						if(thisDesc==descriptor)
						{
							// The text starts after the terminator. For AddComment("", "eng") data
							// 00 'e' 'n' 'g' 00 00, descEnd is 4, the descriptor decodes from 4 to
							// 4 as "", and the text from 5 to 6 as "".
							offset = descEnd+1;
							return ID3v2.DecodeString(encoding, thisFrame.Data, offset, thisFrame.ContentLength);
						}
					}
				}
			}
			throw new ID3v2NoFrameException(Resource.GetString("exId3v2FrameNotExists"));
		}

		public void SetComment(string descriptor, string language, string comment, ID3v2.TextEncoding newEncoding)
		{
			// Finds the frame the same way as LookupComment, decoding the descriptor with the
			// frame's current encoding, then replaces its whole data.
			foreach(ID3v2Frame thisFrame in this.frames)
			{
				if(thisFrame.Name=="COMM" && !thisFrame.Encryption && !thisFrame.Compression)
				{
					int offset=0;
					if(thisFrame.Grouping)
					{
						offset++;
					}
					if(thisFrame.DataLengthIndicator)
					{
						offset+=4;
					}
					ID3v2.TextEncoding encoding = (ID3v2.TextEncoding)thisFrame.Data[offset];
					string thisLang = System.Text.Encoding.ASCII.GetString(thisFrame.Data, offset+1, 3);
					if(thisLang==language)
					{
						offset+=4;
						int descEnd=0;
						for(int i=offset; i<thisFrame.ContentLength; i++)
						{
							if(thisFrame.Data[i]==0x00)
							{
								if(encoding == ID3v2.TextEncoding.ASCII || encoding == ID3v2.TextEncoding.UTF8)
								{
									descEnd=i;
									break;
								}
								else
								{
									// A two-byte terminator starts on a character boundary.
									if((i-offset)%2==0 && i+1<thisFrame.ContentLength && thisFrame.Data[i+1]==0x00)
									{
										descEnd=i+1;
										break;
									}
								}
							}
						}
						if(descEnd==0)
						{
							descEnd=thisFrame.ContentLength;
						}
						string thisDesc = ID3v2.DecodeString(encoding, thisFrame.Data, offset, descEnd);
						if(thisDesc==descriptor)
						{
							// Flags are cleared so the new data is plain, as in SetString.
							thisFrame.Compression = false;
							thisFrame.Encryption = false;
							thisFrame.ReadOnly = false;
							thisFrame.Grouping = false;
							thisFrame.DataLengthIndicator = false;
							thisFrame.FileAlterDiscard = false;
							thisFrame.TagAlterDiscard = false;
							byte[] bComment = ID3v2.EncodeString(newEncoding, comment);
							byte[] bDesc = ID3v2.EncodeString(newEncoding, descriptor);
							// Encoding byte, language, and then descriptor and comment, each with
							// its own preamble and terminator; UTF16 with descriptor "" and
							// comment "hi" gives 4 + 4 + 8 = 16 bytes.
							byte[] data = new byte[bComment.Length+bDesc.Length+4];
							data[0]=(byte)newEncoding;
							// Copies exactly three characters of language; a shorter string
							// throws.
							System.Text.Encoding.ASCII.GetBytes(language, 0, 3, data, 1);
							bDesc.CopyTo(data, 4);
							bComment.CopyTo(data, 4+bDesc.Length);
							thisFrame.Data=data;
							return;
						}
					}
				}
			}
			throw new ID3v2NoFrameException(Resource.GetString("exId3v2FrameNotExists"));
		}

		public void AddComment(string descriptor, string language)
		{
			// Builds an ASCII comment frame with the given language and descriptor, a zero after
			// the descriptor and an empty text ended by a second zero.
			ID3v2Frame comment = new ID3v2Frame(this, "COMM");
			byte[] bLang = System.Text.Encoding.ASCII.GetBytes(language);
			byte[] bDesc = System.Text.Encoding.ASCII.GetBytes(descriptor);
			// 1 encoding byte + language + descriptor + 2 zero bytes; the language must be 3
			// characters for LookupComment and SetComment to find it.
			byte[] data = new byte[bLang.Length + bDesc.Length + 3];
			data[0] = (byte)TextEncoding.ASCII;
			Array.Copy(bLang, 0, data, 1, bLang.Length);
			Array.Copy(bDesc, 0, data, bLang.Length+1, bDesc.Length);
			data[data.Length-1] = data[data.Length-2] = 0x00;
			comment.Data = data;
			this.frames.Add(comment);
		}

///// END FRAME-BASED PARSER METHODS

///// BEGIN MAIN CLASS TAG ACCESSORS
		public string Title
		{
			get
			{
				// A missing frame is added with an empty UTF16 value, so reading a property can
				// change the frame list that WriteTag saves.
				try
				{
					return LookupString("TIT2");
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TIT2");
					this.SetString("TIT2", "", ID3v2.TextEncoding.UTF16);
					return "";
				}
			}
			set
			{
				// SetString throws when the frame is missing; it is then added and set once more.
				try
				{
					this.SetString("TIT2", value, ID3v2.TextEncoding.UTF16);
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TIT2");
					this.SetString("TIT2", value, ID3v2.TextEncoding.UTF16);	
				}
			}
		}

		public string Artist
		{
			get
			{
				try
				{
					return LookupString("TPE1");
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TPE1");
					this.SetString("TPE1", "", ID3v2.TextEncoding.UTF16);
					return "";
				}
			}
			set
			{
				try
				{
					this.SetString("TPE1", value, ID3v2.TextEncoding.UTF16);
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TPE1");
					this.SetString("TPE1", value, ID3v2.TextEncoding.UTF16);
				}
			}
		}

		public string Album
		{
			get
			{
				try
				{
					return LookupString("TALB");
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TALB");
					this.SetString("TALB", "", ID3v2.TextEncoding.UTF16);
					return "";
				}
			}
			set
			{
				try
				{
					this.SetString("TALB", value, ID3v2.TextEncoding.UTF16);
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TALB");
					this.SetString("TALB", value, ID3v2.TextEncoding.UTF16);
				}
			}
		}

		public string Comment
		{
			get
			{
				try
				{
					// Only the comment with an empty descriptor and language "eng" is used; when
					// it is missing, an empty one is added.
					return LookupComment("", "eng");
				}
				catch(ID3v2NoFrameException)
				{
					this.AddComment("", "eng");
					return "";
				}
			}
			set
			{
				try
				{
					// A null value is stored as empty, and CRLF line breaks are stored as LF.
					SetComment("", "eng", (value==null ? "" : value.Replace("\r\n", "\n")), TextEncoding.UTF16);
				}
				catch(ID3v2NoFrameException)
				{
					this.AddComment("", "eng");
					SetComment("", "eng", (value==null ? "" : value.Replace("\r\n", "\n")), TextEncoding.UTF16);
				}
			}
		}

		public string Track
		{
			get
			{
				try
				{
					return LookupString("TRCK");
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TRCK");
					this.SetString("TRCK", "", ID3v2.TextEncoding.UTF16);
					return "";
				}
			}
			set
			{
				try
				{
					this.SetString("TRCK", value, ID3v2.TextEncoding.UTF16);
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TRCK");
					this.SetString("TRCK", value, ID3v2.TextEncoding.UTF16);
				}
			}
		}

		public string Year
		{
			get
			{
				try
				{
					return LookupString("TYER");
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TYER");
					this.SetString("TYER", "", ID3v2.TextEncoding.UTF16);
					return "";
				}
			}
			set
			{
				try
				{
					this.SetString("TYER", value, ID3v2.TextEncoding.UTF16);
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TYER");
					this.SetString("TYER", value, ID3v2.TextEncoding.UTF16);
				}
			}
		}

		public string Genre
		{
			get
			{
				try
				{
					// Numeric genre references in the frame are shown as names through the ID3v1
					// list.
					return ParseID3v2Genre(LookupString("TCON"));
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TCON");
					this.SetString("TCON", "", ID3v2.TextEncoding.UTF16);
					return "";
				}
			}
			set
			{
				try
				{
					// Genre names found in the ID3v1 list are stored as "(index)" references,
					// zero-separated.
					this.SetString("TCON", GenerateID3v2GenreString(value), ID3v2.TextEncoding.UTF16);
				}
				catch(ID3v2NoFrameException)
				{
					this.AddFrame("TCON");
					this.SetString("TCON", GenerateID3v2GenreString(value), ID3v2.TextEncoding.UTF16);
				}
			}
		}

///// END MAIN CLASS TAG ACCESSORS
	}
}
