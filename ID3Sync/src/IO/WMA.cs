/*
 * Reads and writes the title, artist, album, year, comment, genre and track number of a Windows
 * Media file through the Windows Media Format metadata editor, using COM interop. ReadTag and
 * WriteTag each create an editor from WMVCore.dll, open the file, cast the editor to the header
 * interface and use the private name-based helpers. They then close and release the editor.
 * Between calls the values live in private fields: the constructor reads them at once, and the
 * properties change only the fields. A missing attribute reads as an empty string or track 0, and
 * a failure to open the file surfaces as FileNotFoundException.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace ID3Sync.IO {
	public class WMA :  IMetaParser {

		private string    filename;
		private string    title;
		private string    artist;
		private string    album;
		private string    comment;
		private string    year;
		/// <summary>
		/// Held as a number, with 0 meaning no track; the Track property converts it to and from
		/// text.
		/// </summary>
		private uint      track;
		private string    genre;


		/// <summary>
		/// HRESULT values compared with COMException.ErrorCode to tell a missing attribute or an
		/// unopenable file apart from other COM failures.
		/// </summary>
		private enum ComError : int {
			ASF_E_NOTFOUND         = -1072887824,
			NS_E_FILE_OPEN_FAILED  = -1072889827,
		}

		/// <summary>
		/// Members take the values 0 to 6 in declaration order, and those numbers are what the
		/// native calls send and receive as the attribute type.
		/// </summary>
		private enum WMT_ATTR_DATATYPE {
			WMT_TYPE_DWORD,
			WMT_TYPE_STRING, // A NULL terminated 16-bit Unicode string.
			WMT_TYPE_BINARY,
			WMT_TYPE_BOOL,
			WMT_TYPE_QWORD,
			WMT_TYPE_WORD,
			WMT_TYPE_GUID    // 128-bit GUID
		}
		// GUID: 15CC68E3-27CC-4ecd-B222-3F5D02D80BD5
		[ComImport, Guid("15CC68E3-27CC-4ecd-B222-3F5D02D80BD5"),
		 InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
		private interface IWMHeaderInfo3 {
			/// <summary>
			/// For an IUnknown-based COM import, the runtime maps methods to native slots in
			/// declaration order. Every method is therefore declared in sequence, although only
			/// GetAttributeByName and SetAttribute are called here.
			/// </summary>
			void GetAttributeCount(
				[In]  ushort wStreamNum,
				out ushort pcAttributes
				);

			void GetAttributeByIndex(
				[In]     ushort wIndex,
				[In, Out] ref ushort pwStreamNum,
				[Out, MarshalAs(UnmanagedType.LPWStr)]
				System.Text.StringBuilder pwszName,
				[In, Out] ref ushort pcchNameLen,
				out WMT_ATTR_DATATYPE pType,
				IntPtr pValue, // BYTE*, layout depends on pType
				[In, Out] ref ushort pcbLength  // BYTES
				);

			/// <summary>
			/// GetAttributeByName below first calls this with a null buffer and a length of 0, and
			/// then sizes its buffer from the length that comes back.
			/// </summary>
			void GetAttributeByName(
					[In, Out] ref ushort pwStreamNum,
					[In, MarshalAs(UnmanagedType.LPWStr)]
					string pszName,
					out WMT_ATTR_DATATYPE pType,
					[Out, MarshalAs(UnmanagedType.LPArray)]
					byte[] pValue, // BYTE*, layout depends on pType
					[In, Out] ref ushort pcbLength  // BYTES
				);

			void SetAttribute(
				[In]     ushort wStreamNum,
				[In, MarshalAs(UnmanagedType.LPWStr)]
				string pszName,
				[In]     WMT_ATTR_DATATYPE Type,
				[In, MarshalAs(UnmanagedType.LPArray)]
				byte[] pValue,
				[In]    ref  ushort cbLength
				);

			void GetAttributeCountEx(
				[In]  ushort wStreamNum,
				out ushort pcAttributes
				);

			void GetAttributeIndices(
				[In]     ushort wStreamNum,
				[In, MarshalAs(UnmanagedType.LPWStr)] string
				pwszName,
				[In]     ref ushort pwLangIndex,
				[Out, MarshalAs(UnmanagedType.LPArray)]
				ushort[] pwIndices,
				[In, Out] ref ushort pwCount
				);

			void GetAttributeByIndexEx(
					  [In]     ushort wStreamNum,
					  [In]     ushort wIndex,
					  [Out, MarshalAs(UnmanagedType.LPWStr)]
					  System.Text.StringBuilder pwszName,
					  [In, Out] ref ushort pwNameLen,
					  out WMT_ATTR_DATATYPE pType,
					  out ushort pwLangIndex,
					  [Out, MarshalAs(UnmanagedType.LPArray)]
					  byte[] pValue,
					  [In, Out] ref uint   pdwDataLength
				  );

			void ModifyAttribute(
					[In]     ushort wStreamNum,
					[In]     ushort wIndex,
					[In]     WMT_ATTR_DATATYPE Type,
					[In]     ushort wLangIndex,
					IntPtr pValue,
					[In]     uint   dwLength
				);

			void AddAttribute(
					[In]     ushort wStreamNum,
					[In, MarshalAs(UnmanagedType.LPWStr)] string
					pszName,
					out ushort pwIndex,
					[In]     WMT_ATTR_DATATYPE Type,
					[In]     ushort wLangIndex,
					IntPtr pValue,
					[In]     uint dwLength
				);

			void DeleteAttribute(
					[In]     ushort wStreamNum,
					[In]     ushort wIndex
				);
		}

		// GUID: 203CFFE3-2E18-4fdf-B59D-6E71530534CF
		[ComImport, Guid("203CFFE3-2E18-4fdf-B59D-6E71530534CF"),
		InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
		private interface IWMMetadataEditor2 {
			/// <summary>
			/// Slot order matters here as well; this class calls Open, Flush and Close.
			/// </summary>
			void Open(
				[In, MarshalAs(UnmanagedType.LPWStr)] string pwszFilename
			);
			void Close();
			void Flush();
			void OpenEx(
				[In, MarshalAs(UnmanagedType.LPWStr)] string pwszFilename,
				[In] uint dwDesiredAccess,
				[In] uint dwShareMode
			);
		}

		private class WindowsMediaWrapper {
			/// <summary>
			/// PreserveSig = false makes the runtime throw on a failing HRESULT instead of
			/// returning it, so ReadTag and WriteTag see a COMException.
			/// </summary>
			[DllImport("WMVCore.dll", EntryPoint = "WMCreateEditor",
				 PreserveSig = false, ExactSpelling = true,
				 SetLastError = true, CharSet = CharSet.Unicode)]
			public static extern void CreateEditor(
				[Out, MarshalAs(UnmanagedType.Interface)]
				out IWMMetadataEditor2 ppEditor
			);

			/// <summary>
			/// The private constructor keeps this class from being instantiated, since it only
			/// hosts the static import.
			/// </summary>
			private WindowsMediaWrapper() {
			}
		}

		/// <summary>
		/// Reads the tag at construction, so a file that cannot be opened fails here instead of on
		/// first property access.
		/// </summary>
		public WMA(string filename) {
			this.filename = filename;
			ReadTag();
		}

		/// <summary>
		/// Reads in two passes. The first call passes no buffer and only learns the size; then a
		/// buffer of that size is filled and decoded. Returns null when the attribute is absent,
		/// and any other COM error propagates.
		/// </summary>
		private object GetAttributeByName(IWMHeaderInfo3 header,
			string attributeName) {

			WMT_ATTR_DATATYPE attributeType;
			byte[] attributeValue = null;
			ushort attributeLength = 0;
			// according to manual, this must be 0xFFFF: current attr #
			ushort languageIndex = 0xFFFF;
			try {
				header.GetAttributeByName(
					ref languageIndex,
					attributeName,
					out attributeType,
					attributeValue,
					ref attributeLength
				);
			} catch (COMException e) {
				if (e.ErrorCode == (int)ComError.ASF_E_NOTFOUND)
					return null; // ie, not found
				throw e;
			}

			attributeValue = new byte[attributeLength];

			header.GetAttributeByName(
				 ref languageIndex,
				 attributeName,
				 out attributeType,
				 attributeValue,
				 ref attributeLength
			);
			// The boxed result type follows the stored attribute type, not the attribute name.
			return UnpackByteArray(attributeValue, attributeType);
		}


		private void SetAttributeByName(
			IWMHeaderInfo3 header,
			string attributeName,
			byte[] attributeValue,
			WMT_ATTR_DATATYPE attributeType
		) {

			// according to manual, this must be 0xFFFF: current attr #
			ushort languageIndex = 0xFFFF;
			// The length is the full byte count, including the terminator that the callers append
			// to strings.
			ushort len = (ushort)attributeValue.Length;

			header.SetAttribute(
				languageIndex,
				attributeName,
				attributeType,
				attributeValue,
				ref len
			);
		}

		/// <summary>
		/// Converts raw attribute bytes into a boxed value by type. Numeric and bool types are read
		/// from offset 0 with BitConverter, binary is returned as is, a GUID becomes BitConverter's
		/// hyphenated hex text, and an unknown type gives null.
		/// </summary>
		private object UnpackByteArray(
			byte[] attrValue, WMT_ATTR_DATATYPE attrType) {
			switch(attrType) {
				case WMT_ATTR_DATATYPE.WMT_TYPE_STRING: {
						// Anything shorter than one 2-byte character holds no text.
						if(attrValue.Length < 2)
							return null;
						// drop trailing '\0'
						System.Text.StringBuilder s =
							new System.Text.StringBuilder(
								attrValue.Length / 2
							);
						// Stops two bytes early so the terminator is skipped: the 6 bytes of
						// "AB\0" give i = 0 and 2, producing "AB".
						for(int i = 0; i < attrValue.Length - 2; i += 2)
							s.Append(System.BitConverter.ToChar(attrValue, i));

						return s.ToString();
					}
				case WMT_ATTR_DATATYPE.WMT_TYPE_BINARY:
					return attrValue;
				case WMT_ATTR_DATATYPE.WMT_TYPE_BOOL:
					return System.BitConverter.ToBoolean(attrValue, 0);
				case WMT_ATTR_DATATYPE.WMT_TYPE_DWORD:
					return System.BitConverter.ToUInt32(attrValue, 0);
				case WMT_ATTR_DATATYPE.WMT_TYPE_QWORD:
					return System.BitConverter.ToUInt64(attrValue, 0);
				case WMT_ATTR_DATATYPE.WMT_TYPE_WORD:
					return System.BitConverter.ToUInt16(attrValue, 0);
				case WMT_ATTR_DATATYPE.WMT_TYPE_GUID:
					return System.BitConverter.ToString(attrValue);
				default:
					return null;
			}
		}

		/// <summary>
		/// Loads all seven values into the fields, replacing any earlier property changes. Each
		/// absent string attribute becomes "".
		/// </summary>
		public void ReadTag() {
			// Declared outside the try block, so that the finally block releases it on every exit.
			IWMMetadataEditor2 outWmEditor = null; // to draw it out of the try{}

			try {
				WindowsMediaWrapper.CreateEditor(out outWmEditor);
				outWmEditor.Open(filename);
				// QueryInterface:
				IWMHeaderInfo3 outWmHeader = (IWMHeaderInfo3) outWmEditor;
				object t = GetAttributeByName(outWmHeader, "Author");
				artist = (t == null ? "" : (string)t);

				t = GetAttributeByName(outWmHeader, "Title");
				title = (t == null ? "" : (string)t);

				t = GetAttributeByName(outWmHeader, "WM/AlbumTitle");
				album = (t == null ? "" : (string)t);

				t = GetAttributeByName(outWmHeader, "WM/Year");
				year = (t == null ? "" : (string)t);


				t = GetAttributeByName(outWmHeader, "Description");
				comment = (t == null ? "" : (string)t);

				t = GetAttributeByName(outWmHeader, "WM/Genre");
				genre = (t == null ? "" : (string)t);


				// The track may come back as text such as "3/12", which goes through the Track
				// setter's parsing, or as a number, which is unboxed as uint.
				t = GetAttributeByName(outWmHeader, "WM/TrackNumber");
				if(t != null) {
					if(t is string) {
						// this might happen even if the above is for binary
						// Microsoft tag editor writes strings
						Track = (string)t;
					} else {
						track = (t == null ? 0 : (uint)t);
					}
				} else {
					track = 0;
				}

				// If an earlier call throws, this Close is skipped.
				outWmEditor.Close();
			} catch(COMException e) {
				// want to relay more appropriate exception
				if(e.ErrorCode == (int)ComError.NS_E_FILE_OPEN_FAILED)
					throw new FileNotFoundException();
				else
					throw e;
			} finally {
				// Releasing the editor closes the file, also when an error left it open.
				if(outWmEditor != null)
					Marshal.ReleaseComObject(outWmEditor);
			}
		}

		/// <summary>
		/// Writes all seven attributes, including empty ones, strings with their terminator. Nothing
		/// reaches the file until Flush.
		/// </summary>
		public void WriteTag() {
			// Uses a fresh editor and writes the fields as they stand now, not as they were read.
			IWMMetadataEditor2 outWmEditor = null; // to draw it out of the try{}
			try {
				WindowsMediaWrapper.CreateEditor(out outWmEditor);
				outWmEditor.Open(filename);
				// QueryInterface:
				IWMHeaderInfo3 outWmHeader =(IWMHeaderInfo3) outWmEditor;


				// Appending "\0" before UTF-16 encoding stores the terminator that the string type
				// carries. "Rock" becomes 10 bytes, and a null field concatenates as empty, so
				// only the terminator is written.
				SetAttributeByName(outWmHeader, "WM/AlbumTitle", 
					System.Text.Encoding.Unicode.GetBytes(album + "\0"),
					WMT_ATTR_DATATYPE.WMT_TYPE_STRING
				);

				SetAttributeByName(outWmHeader, "Author", 
					System.Text.Encoding.Unicode.GetBytes(artist + "\0"),
					WMT_ATTR_DATATYPE.WMT_TYPE_STRING
				);

				SetAttributeByName(outWmHeader, "Title", 
					System.Text.Encoding.Unicode.GetBytes(title + "\0"),
					WMT_ATTR_DATATYPE.WMT_TYPE_STRING
				);

				SetAttributeByName(outWmHeader, "WM/Year", 
					System.Text.Encoding.Unicode.GetBytes(year + "\0"),
					WMT_ATTR_DATATYPE.WMT_TYPE_STRING
				);

				SetAttributeByName(outWmHeader, "Description", 
					System.Text.Encoding.Unicode.GetBytes(comment + "\0"),
					WMT_ATTR_DATATYPE.WMT_TYPE_STRING
				);

				SetAttributeByName(outWmHeader, "WM/Genre", 
					System.Text.Encoding.Unicode.GetBytes(genre + "\0"),
					WMT_ATTR_DATATYPE.WMT_TYPE_STRING
				);

				// Written as a 4-byte DWORD even when it was read as text, and a value of 0 is
				// stored as is.
				SetAttributeByName(outWmHeader, "WM/TrackNumber", 
					System.BitConverter.GetBytes(track),
					WMT_ATTR_DATATYPE.WMT_TYPE_DWORD
				);

				outWmEditor.Flush();
				outWmEditor.Close();
		 } catch(COMException e) {
				// Same mapping as in ReadTag: a failure to open becomes FileNotFoundException, and
				// other COM errors are rethrown.
				if(e.ErrorCode == (int)ComError.NS_E_FILE_OPEN_FAILED)
					throw new FileNotFoundException();
				else
					throw e;
			} finally {
				// Releasing the editor closes the file, also when an error left it open.
				if(outWmEditor != null)
					Marshal.ReleaseComObject(outWmEditor);
			}
		}


		public string Title {
			get {
				return title;

			}
			set {
				title = value;
			}
		}
		public string Artist {
			get {
				return artist;
			}
			set {
				artist = value;
			}
		}
		public string Album {
			get {
				return album;
			}
			set {
				album = value;
			}
		}
		public string Year {
			get {
				return year;
			}
			set {
				year = value;
			}
		}
		/// <summary>
		/// Shows the numeric track as text: 0 reads as "" and 7 reads as "7".
		/// </summary>
		public string Track {
			get {
				if(track != 0)
					return track.ToString();
				else
					return "";
			}
			set {
				// Parses only the part before the first '/', so "3/12" gives 3. Null gives 0
				// directly, and "" or non-numeric text such as "A1" gives 0 through the
				// FormatException handler.
				try {
					// some support for "xx/yy" parsing (x=track,y=total)
					if(value != null) {
						string tmp = value.Split('/')[0];
						// convert here in case it isn't reset
						track = Convert.ToUInt32(tmp);
					} else {
						track = 0;
					}
				} catch(System.FormatException) {
					track = 0;
				}
			}
		}
		public string Genre {
			get {
				return genre;
			}
			set {
				genre = value;
			}
		}
		public string Comment {
			get {
				return comment;
			}
			set {
				comment = value;
			}
		}
	}
}
