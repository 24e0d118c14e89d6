/*
 * Uses ffmpeg to make real Ogg Vorbis files, then reads and rewrites their comment header with
 * OGG. It walks the pages of the saved file to check each CRC and the lacing of the comment
 * packet. Further cases cover a file with no Vorbis comment and reading a file that another stream
 * holds open. OggCrc recomputes the page checksum on its own.
 */
using System;
using System.IO;
using System.Linq;
using ID3Sync.IO;
using Xunit;

namespace ID3Sync.Tests
{
	public class OGGTests
	{
		[Fact]
		public void ReadsSetsAndWritesTheSevenFieldsOfARealOggFile()
		{
			// ffmpeg writes the field names in lower case.
			string path = TestFiles.Ffmpeg(".ogg", "-c:a libvorbis -metadata title=\"Original\" -metadata artist=Someone");
			var tag = new OGG(path);
			Assert.Equal("Original", tag.Title);
			Assert.Equal("Someone", tag.Artist);

			tag.Title = "Neuer Titel ü"; tag.Artist = "A; B"; tag.Album = "Album"; tag.Track = "3";
			tag.Year = "2001"; tag.Genre = "Jazz"; tag.Comment = "Kommentar";
			tag.WriteTag();

			var again = new OGG(path);
			Assert.Equal(new[] { "Neuer Titel ü", "A; B", "Album", "3", "2001", "Jazz", "Kommentar" },
				new[] { again.Title, again.Artist, again.Album, again.Track, again.Year, again.Genre, again.Comment });
			string probe = TestFiles.Run("ffprobe", "-v error -show_streams " + path);
			// The names are written in upper case, and the lower-case ones from ffmpeg do not
			// remain beside them.
			Assert.Contains("TAG:TITLE=Neuer Titel ü", probe);
			Assert.DoesNotContain("TAG:title=", probe);
			// ffprobe shows the artist as "A;B", while OGG reads back the "A; B" that was set.
			Assert.Contains("TAG:ARTIST=A;B", probe);
		}

		[Fact]
		public void LongCommentGetsNewLacingAndAValidPageChecksum()
		{
			// A second write replaces a comment page that was already rewritten and has grown past
			// one 255-byte segment.
			string path = TestFiles.Ffmpeg(".ogg", "-c:a libvorbis");
			var tag = new OGG(path);
			tag.Comment = new string('c', 600);
			tag.WriteTag();
			tag.Comment = new string('d', 700);
			tag.WriteTag();

			byte[] file = File.ReadAllBytes(path);
			int page = 0, pages = 0;
			while (page < file.Length)
			{
				// Byte 26 is the segment count. The page body is the sum of the lacing values
				// after the 27-byte header.
				int segments = file[page + 26];
				int size = 27 + segments + file.Skip(page + 27).Take(segments).Sum(b => b);
				byte[] raw = file.Skip(page).Take(size).ToArray();
				uint stored = BitConverter.ToUInt32(raw, 22);
				// The stored CRC at bytes 22 to 25 is zeroed before the page is checksummed.
				raw[22] = raw[23] = raw[24] = raw[25] = 0;
				Assert.Equal(OggCrc(raw), stored);
				if (pages == 1)
				{
					// The comment packet starts the second page: its length in 255s, then the rest.
					int at = page + 27 + segments + 7, length = 7;
					for (int field = -1, count = 0; field < count; field++)
					{
						int n = BitConverter.ToInt32(file, at);
						length += 4 + n;
						at += 4 + n;
						if (field == -1) { count = BitConverter.ToInt32(file, at); length += 4; at += 4; }
					}
					// The final byte holds the framing bit. A 760-byte packet, for example, laces
					// as 255, 255, 250.
					length++;
					byte[] lacing = Enumerable.Repeat((byte)255, length / 255).Concat(new[] { (byte)(length % 255) }).ToArray();
					Assert.True(length > 700);
					Assert.Equal(lacing, file.Skip(page + 27).Take(lacing.Length).ToArray());
				}
				page += size;
				pages++;
			}
			Assert.Equal(new string('d', 700), new OGG(path).Comment);
			// -xerror makes ffmpeg fail on any decode error, so the rewritten file must still play
			// through.
			TestFiles.Run("ffmpeg", "-v error -xerror -i " + path + " -f null -");
		}

		[Fact]
		public void FileWithoutVorbisCommentThrowsOGGException()
		{
			// An MP3 holds no Vorbis comment, so the constructor throws with the exOGGNoComment
			// text.
			string path = TestFiles.Ffmpeg(".mp3", "");
			var e = Assert.Throws<OGGException>(() => new OGG(path));
			Assert.Equal(Resource.GetString("exOGGNoComment"), e.Message);

			// A comment that goes on into the next page is not read as far as the page ends.
			path = TestFiles.Ffmpeg(".ogg", "-c:a libvorbis -metadata title=" + new string('t', 70000));
			Assert.Throws<OGGException>(() => new OGG(path));
		}

		[Fact]
		public void FileOthersOnlyLetBeReadIsRead()
		{
			string path = TestFiles.Ffmpeg(".ogg", "-c:a libvorbis -metadata title=Shared");
			using (new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
				Assert.Equal("Shared", new OGG(path).Title);
		}

		/// <summary>The Ogg page checksum, bit by bit: polynomial 0x04C11DB7, no reflection, initial 0.</summary>
		private static uint OggCrc(byte[] data)
		{
			// Each byte is XORed into the top eight bits and then shifted out MSB first, one bit
			// at a time. A set top bit folds in the polynomial.
			uint crc = 0;
			foreach (byte b in data)
			{
				crc ^= (uint)b << 24;
				for (int i = 0; i < 8; i++) crc = (crc & 0x80000000) != 0 ? (crc << 1) ^ 0x04C11DB7 : crc << 1;
			}
			return crc;
		}
	}
}
