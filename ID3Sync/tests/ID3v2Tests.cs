/*
 * Builds MP3 files, either with ffmpeg or byte by byte through TestFiles, reads them with ID3v2
 * and writes them back. Byte checks on the saved file cover frame layout, flags, padding and the
 * audio that follows. The tests cover ID3v2.2, 2.3 and 2.4 headers, unsynchronisation, genre
 * references, COMM frames and both UTF-16 byte orders. The first argument of TestFiles.Mp3 is the
 * tag's major version.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using ID3Sync.IO;
using Xunit;

namespace ID3Sync.Tests
{
	public class ID3v2Tests
	{
		[Fact]
		public void ReadsSetsAndWritesTheSevenFieldsOfARealMp3()
		{
			// The umlauts check that non-ASCII text survives a read from a tag written by another
			// program.
			string path = TestFiles.Ffmpeg(".mp3", "-id3v2_version 3 -metadata title=\"Hällo wörld\" -metadata artist=Someone");
			var tag = new ID3v2(path);
			Assert.Equal("Hällo wörld", tag.Title);
			Assert.Equal("Someone", tag.Artist);

			tag.Title = "Neuer Titel ü"; tag.Artist = "Künstler"; tag.Album = "Album"; tag.Track = "3/12";
			tag.Year = "2001"; tag.Genre = "Jazz"; tag.Comment = "Line one\r\nline two";
			tag.WriteTag();

			var again = new ID3v2(path);
			// "3/12" comes back whole, while the "\r\n" in the comment comes back as "\n".
			Assert.Equal(new[] { "Neuer Titel ü", "Künstler", "Album", "3/12", "2001", "Jazz", "Line one\nline two" },
				new[] { again.Title, again.Artist, again.Album, again.Track, again.Year, again.Genre, again.Comment });
			// ffprobe reads the rewritten file on its own, which shows that another reader accepts
			// the saved tag.
			string probe = TestFiles.Run("ffprobe", "-v error -show_format " + path);
			Assert.Contains("title=Neuer Titel ü", probe);
			Assert.Contains("genre=Jazz", probe);
		}

		[Fact]
		public void Version22FramesAreRenamedAndUnknownOnesSkipped()
		{
			// Version 2.2 uses three-letter frame IDs. The PIC frame is not one of the fields
			// read, so it is skipped, and "(17)" is a genre reference that resolves to "Rock".
			string path = TestFiles.Mp3(2, 0, 20,
				TestFiles.Frame22("TT2", TestFiles.Text("Old title")),
				TestFiles.Frame22("PIC", new byte[40]),
				TestFiles.Frame22("TP1", TestFiles.Text("Old artist")),
				TestFiles.Frame22("TCO", TestFiles.Text("(17)")));
			var tag = new ID3v2(path);
			Assert.Equal("Old title", tag.Title);
			Assert.Equal("Old artist", tag.Artist);
			Assert.Equal("Rock", tag.Genre);

			tag.WriteTag();
			byte[] file = File.ReadAllBytes(path);
			// Byte 3 of the header is the major version. The write saves a 2.2 tag as version 3.
			Assert.Equal(3, file[3]);
			Assert.Equal("Old artist", new ID3v2(path).Artist);
		}

		[Fact]
		public void Version24FrameSizesAreSynchsafe()
		{
			// A 200-character title makes a frame size above 127, so in version 2.4 the size takes
			// more than one synchsafe byte of seven bits each. Reading the title back whole shows
			// the size was decoded that way.
			string title = new string('x', 200);
			string path = TestFiles.Mp3(4, 0, 10, TestFiles.Frame(4, "TIT2", TestFiles.Text(title)), TestFiles.Frame(4, "TPE1", TestFiles.Text("A")));
			var tag = new ID3v2(path);
			Assert.Equal(title, tag.Title);
			Assert.Equal("A", tag.Artist);

			tag.Artist = "B";
			tag.WriteTag();
			Assert.Equal(title, new ID3v2(path).Title);
			Assert.Equal("B", new ID3v2(path).Artist);
		}

		[Fact]
		public void UnsynchronisedVersion23TagWithExtendedHeaderIsRead()
		{
			// A v2.3 extended header: its size of 6 counts only the bytes after the size field.
			byte[] ext = { 0, 0, 0, 6, 0, 0, 0, 0, 0, 0 };
			byte[] frames = TestFiles.Frame(3, "TIT2", TestFiles.Text("ÿÿ title")).Concat(TestFiles.Frame(3, "TPE1", TestFiles.Text("ÿ"))).ToArray();
			var unsync = new System.Collections.Generic.List<byte>();
			foreach (byte b in ext.Concat(frames))
			{
				// Unsynchronisation puts a 0 after every 0xFF that is followed by 0 or by a byte
				// of 0xE0 or more. The reader must strip these zeros before it parses.
				if (unsync.Count > 0 && unsync[unsync.Count - 1] == 0xFF && (b == 0 || b >= 0xE0)) unsync.Add(0);
				unsync.Add(b);
			}
			// 0xC0 sets both the unsynchronisation flag and the extended-header flag.
			string path = TestFiles.Mp3(3, 0xC0, 4, unsync.ToArray());
			var tag = new ID3v2(path);
			Assert.Equal("ÿÿ title", tag.Title);
			Assert.Equal("ÿ", tag.Artist);
		}

		[Fact]
		public void Version23FrameFlagsAreReadAndWrittenInTheirOwnBits()
		{
			// Grouping (0x20) puts a group byte before the text, compression (0x80) leaves the text
			// unread; file alter discard (0x40) keeps the frame on save, tag alter discard (0x80) drops it.
			byte[] grouped = TestFiles.Frame(3, "TIT2", new byte[] { 7 }.Concat(TestFiles.Text("Grouped")).ToArray());
			// A compressed v2.3 frame starts with its four-byte decompressed size. The Year is
			// read as "", because the text is not decompressed.
			byte[] compressed = TestFiles.Frame(3, "TYER", new byte[] { 0, 0, 0, 4, 0x78, 0x9C, 3, 0 });
			byte[] fileAlter = TestFiles.Frame(3, "TPE1", TestFiles.Text("Kept"));
			byte[] tagAlter = TestFiles.Frame(3, "XTST", TestFiles.Text("Dropped"));
			// After the four-byte ID and four-byte size, offset 8 holds the status flags and
			// offset 9 the format flags.
			grouped[9] = 0x20; compressed[9] = 0x80; fileAlter[8] = 0x40; tagAlter[8] = 0x80;
			string path = TestFiles.Mp3(3, 0, 50, grouped, compressed, fileAlter, tagAlter);
			var tag = new ID3v2(path);
			Assert.Equal(("Grouped", "", "Kept"), (tag.Title, tag.Year, tag.Artist));

			tag.WriteTag();
			Assert.Equal(("Grouped", "Kept"), (new ID3v2(path).Title, new ID3v2(path).Artist));
			// Code page 28591 maps each byte to one char, so IndexOf positions equal byte offsets
			// in the file.
			string file = Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(path));
			Assert.Equal(0x20, file[file.IndexOf("TIT2") + 9]);
			Assert.Equal(0x80, file[file.IndexOf("TYER") + 9]);
			Assert.Equal(0x40, file[file.IndexOf("TPE1") + 8]);
			Assert.DoesNotContain("XTST", file);
		}

		[Fact]
		public void FileOthersOnlyLetBeReadIsRead()
		{
			string path = TestFiles.Mp3(3, 0, 50, TestFiles.Frame(3, "TIT2", TestFiles.Text("Shared")));
			// Another stream already holds the file with FileShare.Read, so reading succeeds only
			// if ID3v2 opens the file read-only with sharing that permits this.
			using (new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
				Assert.Equal("Shared", new ID3v2(path).Title);
		}

		[Fact]
		public void WriteSavesInPlaceWhenTheFramesFitElseRebuildsWithPadding()
		{
			string path = TestFiles.Mp3(3, 0, 0, TestFiles.Frame(3, "TIT2", TestFiles.Text("Short")));
			var tag = new ID3v2(path);
			tag.Title = "A longer title than before";
			tag.WriteTag();
			byte[] rebuilt = File.ReadAllBytes(path);
			// Header 10, encoding byte 1, byte-order mark 2, two bytes per char and a two-byte
			// terminator: 10 + 1 + 2 + 52 + 2 = 67.
			int frameBytes = 10 + 1 + 2 + 2 * "A longer title than before".Length + 2;
			// The rebuilt tag is its 10-byte header, the frame and 1024 bytes of padding, and the
			// audio follows unchanged.
			Assert.Equal(10 + frameBytes + 1024 + TestFiles.Audio.Length, rebuilt.Length);
			Assert.Equal(TestFiles.Audio, rebuilt.Skip(rebuilt.Length - TestFiles.Audio.Length).ToArray());

			tag.Title = "Fits";
			tag.Artist = "In the padding";
			// The two new frames take 23 and 43 bytes, 66 in all, which fits in 67 + 1024. So the
			// file keeps its length.
			tag.WriteTag();
			byte[] inPlace = File.ReadAllBytes(path);
			Assert.Equal(rebuilt.Length, inPlace.Length);
			Assert.Equal(TestFiles.Audio, inPlace.Skip(inPlace.Length - TestFiles.Audio.Length).ToArray());
			var again = new ID3v2(path);
			Assert.Equal("Fits", again.Title);
			Assert.Equal("In the padding", again.Artist);
		}

		[Fact]
		public void FileWithoutTagGetsOneBeforeTheAudio()
		{
			// A file of bare audio has no tag, so every field reads "" and writing puts "ID3" at
			// offset 0.
			string path = TestFiles.TempPath(".mp3");
			File.WriteAllBytes(path, TestFiles.Audio);
			var tag = new ID3v2(path);
			Assert.Equal("", tag.Title);
			tag.Title = "New";
			tag.WriteTag();
			byte[] file = File.ReadAllBytes(path);
			Assert.Equal("ID3", Encoding.ASCII.GetString(file, 0, 3));
			Assert.Equal(TestFiles.Audio, file.Skip(file.Length - TestFiles.Audio.Length).ToArray());
			Assert.Equal("New", new ID3v2(path).Title);
		}

		[Fact]
		public void GenresMapToAndFromNumberReferences()
		{
			// Number references resolve to names, and free text follows; all are joined with "; ".
			string path = TestFiles.Mp3(3, 0, 50, TestFiles.Frame(3, "TCON", TestFiles.Text("(17)(8)Remix")));
			var tag = new ID3v2(path);
			Assert.Equal("Rock; Jazz; Remix", tag.Genre);

			tag.Genre = "jazz; My Style";
			tag.WriteTag();
			byte[] file = File.ReadAllBytes(path);
			Encoding bytes = Encoding.GetEncoding(28591);
			// "jazz" matches genre 8 whatever its case and is written as "(8)". The entries are
			// UTF-16, with a null between them.
			Assert.Contains(bytes.GetString(Encoding.Unicode.GetBytes("(8)\0My Style")), bytes.GetString(file));
			Assert.Equal("Jazz; My Style", new ID3v2(path).Genre);
		}

		[Fact]
		public void CommentIsTheEnglishFrameWithoutDescription()
		{
			// A COMM frame holds an encoding byte, a three-letter language, a null-terminated
			// description and then the text. Only "eng" with an empty description is the Comment,
			// and the other frames survive the write.
			byte[] german = new byte[] { 0 }.Concat(Encoding.ASCII.GetBytes("deu\0Kommentar")).ToArray();
			byte[] described = new byte[] { 0 }.Concat(Encoding.ASCII.GetBytes("engiTunNORM\0 000")).ToArray();
			byte[] english = new byte[] { 0 }.Concat(Encoding.ASCII.GetBytes("eng\0The comment")).ToArray();
			string path = TestFiles.Mp3(3, 0, 50, TestFiles.Frame(3, "COMM", german), TestFiles.Frame(3, "COMM", described), TestFiles.Frame(3, "COMM", english));
			var tag = new ID3v2(path);
			Assert.Equal("The comment", tag.Comment);

			tag.Comment = "Neu";
			tag.WriteTag();
			var again = new ID3v2(path);
			Assert.Equal("Neu", again.Comment);
			Assert.Equal("Kommentar", again.LookupComment("", "deu"));
			Assert.Equal(" 000", again.LookupComment("iTunNORM", "eng"));
		}

		[Fact]
		public void Utf16TextOfEitherByteOrderAndDescribedUtf16CommentsAreRead()
		{
			// Encoding 1 with the mark FE FF means big-endian UTF-16.
			byte[] bigEndian = new byte[] { 1, 0xFE, 0xFF }.Concat(Encoding.BigEndianUnicode.GetBytes("Big end\0")).ToArray();
			// Skip(1) drops the encoding byte at the start of each Text result. The single 1
			// before "eng" then serves for both description and value.
			byte[] described = new byte[] { 1 }.Concat(Encoding.ASCII.GetBytes("eng")).Concat(TestFiles.Text("iTunNORM").Skip(1)).Concat(TestFiles.Text("Value").Skip(1)).ToArray();
			string path = TestFiles.Mp3(3, 0, 50, TestFiles.Frame(3, "TIT2", bigEndian), TestFiles.Frame(3, "COMM", described));
			var tag = new ID3v2(path);
			Assert.Equal("Big end", tag.Title);
			Assert.Equal("Value", tag.LookupComment("iTunNORM", "eng"));

			// Written back, each string ends in a two-byte terminator.
			tag.SetComment("iTunNORM", "eng", "New", ID3v2.TextEncoding.UTF16);
			tag.WriteTag();
			Assert.Equal("New", new ID3v2(path).LookupComment("iTunNORM", "eng"));
		}
	}
}
