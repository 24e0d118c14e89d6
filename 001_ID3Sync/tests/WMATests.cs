using System;
using System.Diagnostics;
using System.IO;
using ID3Sync.IO;
using Xunit;

public class WMATests : IDisposable {
	private readonly string dir = Path.Combine(Path.GetTempPath(), "wma-" + Guid.NewGuid().ToString("N"));

	public WMATests() { Directory.CreateDirectory(dir); }

	public void Dispose() { Directory.Delete(dir, true); }

	private string MakeWma() {
		string path = Path.Combine(dir, "x.wma");
		var info = new ProcessStartInfo("ffmpeg", "-nostdin -loglevel error -y -f lavfi -i sine=d=1 -c:a wmav2 \"" + path + "\"") {
			UseShellExecute = false
		};
		using (Process p = Process.Start(info)) {
			p.WaitForExit();
			Assert.Equal(0, p.ExitCode);
		}
		return path;
	}

	[Fact]
	public void WrittenFieldsReadBack() {
		string path = MakeWma();
		var wma = new WMA(path);
		wma.Title = "Ünïcødé 日本";
		wma.Artist = "Björk";
		wma.Album = "Début – 東京";
		wma.Year = "1993";
		wma.Comment = "Ça va, 世界";
		wma.Genre = "Électronique";
		wma.Track = "7";
		wma.WriteTag();

		var back = new WMA(path);
		Assert.Equal("Ünïcødé 日本", back.Title);
		Assert.Equal("Björk", back.Artist);
		Assert.Equal("Début – 東京", back.Album);
		Assert.Equal("1993", back.Year);
		Assert.Equal("Ça va, 世界", back.Comment);
		Assert.Equal("Électronique", back.Genre);
		Assert.Equal("7", back.Track);
	}

	[Fact]
	public void TrackWithTotalKeepsTrackNumber() {
		string path = MakeWma();
		var wma = new WMA(path);
		wma.Track = "3/12";
		wma.WriteTag();
		Assert.Equal("3", new WMA(path).Track);
	}

	[Fact]
	public void MissingFileThrowsFileNotFound() {
		Assert.Throws<FileNotFoundException>(() => new WMA(Path.Combine(dir, "none.wma")));
	}
}
