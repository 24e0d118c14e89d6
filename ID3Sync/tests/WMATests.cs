/*
 * Checks that WMA tags survive writing and rereading: each test encodes a fresh one-second WMA
 * with ffmpeg, sets fields, calls WriteTag, then reads them back through a second WMA.
 */
using System;
using System.IO;
using ID3Sync.IO;
using Xunit;

public class WMATests {
	private static string MakeWma() {
		return ID3Sync.Tests.TestFiles.Ffmpeg(".wma", "-c:a wmav2");
	}

	[Fact]
	public void WrittenFieldsReadBack() {
		string path = MakeWma();
		var wma = new WMA(path);
		// Non-ASCII text exposes any encoding loss.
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
		// Only the track number before the slash reads back: "3/12" gives "3".
		Assert.Equal("3", new WMA(path).Track);
	}

	[Fact]
	public void MissingFileThrowsFileNotFound() {
		// TempPath only builds an unused GUID name, so no file exists.
		Assert.Throws<FileNotFoundException>(() => new WMA(ID3Sync.Tests.TestFiles.TempPath(".wma")));
	}
}
