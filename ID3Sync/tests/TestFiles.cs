using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;

namespace ID3Sync.Tests
{
	/// <summary>
	/// Makes the files the tests read: real ones through Debian's ffmpeg, and ID3v2 tags byte by byte.
	/// </summary>
	static class TestFiles
	{
		public static readonly byte[] Audio = Enumerable.Range(0, 300).Select(i => (byte)(i % 7 == 0 ? 0xFF : i)).ToArray();

		public static string TempPath(string extension)
		{
			return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + extension);
		}

		public static string Ffmpeg(string extension, string arguments)
		{
			string path = TempPath(extension);
			Run("ffmpeg", "-loglevel error -y -f lavfi -i sine=d=1 " + arguments + " " + path);
			return path;
		}

		public static string Run(string program, string arguments)
		{
			var start = new ProcessStartInfo(program, arguments) { UseShellExecute = false, RedirectStandardOutput = true };
			using (Process p = Process.Start(start))
			{
				string output = p.StandardOutput.ReadToEnd();
				p.WaitForExit();
				if (p.ExitCode != 0) throw new Exception(program + " failed: " + arguments);
				return output;
			}
		}

		/// <summary>A v2.2 frame: three-letter name and 24-bit size.</summary>
		public static byte[] Frame22(string name, byte[] body)
		{
			return Encoding.ASCII.GetBytes(name).Concat(new[] { (byte)(body.Length >> 16), (byte)(body.Length >> 8), (byte)body.Length }).Concat(body).ToArray();
		}

		/// <summary>A v2.3 (plain size) or v2.4 (synchsafe size) frame.</summary>
		public static byte[] Frame(int version, string name, byte[] body)
		{
			int n = body.Length, shift = version == 4 ? 7 : 8, mask = version == 4 ? 0x7F : 0xFF;
			byte[] size = { (byte)((n >> 3 * shift) & mask), (byte)((n >> 2 * shift) & mask), (byte)((n >> shift) & mask), (byte)(n & mask) };
			return Encoding.ASCII.GetBytes(name).Concat(size).Concat(new byte[2]).Concat(body).ToArray();
		}

		public static byte[] Text(string text)
		{
			return new byte[] { 1 }.Concat(new UnicodeEncoding(false, true).GetPreamble()).Concat(Encoding.Unicode.GetBytes(text + "\0")).ToArray();
		}

		/// <summary>Writes a file of a tag holding the content (and padding), then the audio.</summary>
		public static string Mp3(byte version, byte flags, int padding, params byte[][] content)
		{
			byte[] body = content.SelectMany(c => c).Concat(new byte[padding]).ToArray();
			int n = body.Length;
			byte[] header = { 0x49, 0x44, 0x33, version, 0, flags, (byte)((n >> 21) & 0x7F), (byte)((n >> 14) & 0x7F), (byte)((n >> 7) & 0x7F), (byte)(n & 0x7F) };
			string path = TempPath(".mp3");
			File.WriteAllBytes(path, header.Concat(body).Concat(Audio).ToArray());
			return path;
		}
	}
}
