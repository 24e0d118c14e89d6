/*
 * Checks that FilenameParser maps the parts of a Windows path onto a %-token pattern. It checks
 * how names are tidied when the pattern fits, what happens when it doesn't fit, and how
 * GuessPattern builds a pattern by finding an ID3v2 tag's values in the path. Each case rests only
 * on the parser's public properties and on CapText.
 */
using ID3Sync.IO;
using Xunit;

namespace ID3Sync.Tests
{
	public class FilenameParserTests
	{
		[Fact]
		public void ParsesTheFieldsOfAPathWithAPattern()
		{
			// The constructor parses at once. Underscores become spaces, words are capitalized and
			// "07" becomes "7".
			var parser = new FilenameParser(@"C:\Music\pink_FLOYD\The Wall\07 - another brick.mp3", @"%A\%l\%N - %T");
			Assert.Equal("Pink Floyd", parser.Artist);
			Assert.Equal("The Wall", parser.Album);
			Assert.Equal("7", parser.Track);
			Assert.Equal("Another Brick", parser.Title);

			parser = new FilenameParser(@"D:\x\1999 rock_pop (live).mp3", "%Y %G %C");
			// These options only take effect after ParseFilename runs again. The underscore stays
			// in "rock_pop", and Artist is empty because the pattern has no %A.
			parser.Capitalize = false;
			parser.FixWhitespaces = false;
			parser.ParseFilename();
			Assert.Equal(("", "1999", "rock_pop", "(live)"), (parser.Artist, parser.Year, parser.Genre, parser.Comment));
		}

		[Fact]
		public void FieldsAreEmptyWhenThePatternDoesNotMatch()
		{
			// The "%A-%T" pattern needs a dash, so with none present every field is left "".
			var parser = new FilenameParser(@"C:\Music\no dash here.mp3", "%A-%T");
			Assert.Equal(("", "", ""), (parser.Artist, parser.Title, parser.Track));
		}

		[Fact]
		public void CapitalizeKeepsLeadingPunctuation()
		{
			// CapText serves as a MatchEvaluator on each run of non-space characters. The first
			// letter after leading punctuation is raised, and the rest is lowered.
			Assert.Equal("(Mccartney", System.Text.RegularExpressions.Regex.Replace("(mcCARTNEY", "[^\\s]+", FilenameParser.CapText));
		}

		[Fact]
		public void GuessesThePatternFromTheTags()
		{
			// Makes an MP3 whose tag has only a title and an artist. GuessPattern must find these
			// values in the path even with "_" and different case.
			string path = TestFiles.Mp3(3, 0, 200, TestFiles.Frame(3, "TIT2", TestFiles.Text("Song Title")), TestFiles.Frame(3, "TPE1", TestFiles.Text("artist name")));
			var tag = new ID3v2(path);
			var parser = new FilenameParser(@"C:\mp3\Artist_Name\03 - Song Title.mp3", "%A");
			parser.GuessPattern(tag, null);
			Assert.Equal(@"%A\%N-%T", parser.Pattern);

			parser = new FilenameParser(@"C:\Music\Artist Name\03 - Song Title.mp3", "%A");
			// With a second tag given, the folder above the artist is taken in as %L, and parsing
			// with the guessed pattern reads "Music" as the album.
			parser.GuessPattern(tag, tag);
			Assert.Equal(@"%L\%A\%N-%T", parser.Pattern);
			parser.ParseFilename();
			Assert.Equal(("Music", "Artist Name", "3", "Song Title"), (parser.Album, parser.Artist, parser.Track, parser.Title));

			// Characters that mean something in a regular expression are matched as they are.
			tag.Title = "A+B {Live} $5 ^";
			parser = new FilenameParser(@"C:\Music\Artist Name\03 - A+B {Live} $5 ^.mp3", "%A");
			parser.GuessPattern(tag, tag);
			Assert.Equal(@"%L\%A\%N-%T", parser.Pattern);
		}
	}
}
