/*
 * Maps ID3v1 genre numbers to their names through one static array. The array index is the genre
 * number. GetGenres hands out the whole list, and GetGenreName looks up one number. Nothing is
 * ever instantiated, and no state changes after the type is loaded.
 */
namespace ID3Sync.IO
{
	/// <summary>
	/// The ID3v1 genre list, which ID3v2 genre frames refer to as "(n)".
	/// </summary>
	public sealed class ID3v1
	{
		/// <summary>
		/// Index = genre number: 0 to 79 are the ID3v1 standard, 80 to 147 the Winamp extensions.
		/// </summary>
		private static readonly string[] genres = {
			"Blues", "Classic Rock", "Country", "Dance", "Disco", "Funk", "Grunge", "Hip-Hop",
			"Jazz", "Metal", "New Age", "Oldies", "Other", "Pop", "R&B", "Rap",
			"Reggae", "Rock", "Techno", "Industrial", "Alternative", "Ska", "Death Metal", "Pranks",
			"Soundtrack", "Euro-Techno", "Ambient", "Trip-Hop", "Vocal", "Jazz+Funk", "Fusion", "Trance",
			"Classical", "Instrumental", "Acid", "House", "Game", "Sound Clip", "Gospel", "Noise",
			"AlternRock", "Bass", "Soul", "Punk", "Space", "Meditative", "Instrumental Pop", "Instrumental Rock",
			"Ethnic", "Gothic", "Darkwave", "Techno-Industrial", "Electronic", "Pop-Folk", "Eurodance", "Dream",
			"Southern Rock", "Comedy", "Cult", "Gangsta", "Top 40", "Christian Rap", "Pop/Funk", "Jungle",
			"Native American", "Cabaret", "New Wave", "Psychadelic", "Rave", "Showtunes", "Trailer", "Lo-Fi",
			"Tribal", "Acid Punk", "Acid Jazz", "Polka", "Retro", "Musical", "Rock & Roll", "Hard Rock",
			"Folk", "Folk-Rock", "National Folk", "Swing", "Fast Fusion", "Bebob", "Latin", "Revival",
			"Celtic", "Bluegrass", "Avantgarde", "Gothic Rock", "Progressive Rock", "Psychedelic Rock", "Symphonic Rock", "Slow Rock",
			"Big Band", "Chorus", "Easy Listening", "Acoustic", "Humour", "Speech", "Chanson", "Opera",
			"Chamber Music", "Sonata", "Symphony", "Booty Bass", "Primus", "Porn Groove", "Satire", "Slow Jam",
			"Club", "Tango", "Samba", "Folklore", "Ballad", "Power Ballad", "Rhythmic Soul", "Freestyle",
			"Duet", "Punk Rock", "Drum Solo", "A capella", "Euro-House", "Dance Hall", "Goa", "Drum & Bass",
			"Club-House", "Hardcore", "Terror", "Indie", "BritPop", "Negerpunk", "Polsk Punk", "Beat",
			"Christian Gangsta Rap", "Heavy Metal", "Black Metal", "Crossover", "Contemporary Christian", "Christian Rock", "Merengue", "Salsa",
			"Thrash Metal", "Anime", "JPop", "Synthpop"
		};

		/// <summary>
		/// The private constructor is the only constructor, so no instance can be made and every
		/// member is used statically.
		/// </summary>
		private ID3v1() {}

		/// <summary>
		/// Hands back the shared array itself, so the position of each name is still its genre
		/// number, from "Blues" at 0 to "Synthpop" at 147.
		/// </summary>
		public static string[] GetGenres()
		{
			return genres;
		}

		/// <summary>
		/// A number past the end of the list has no name and gives "".
		/// </summary>
		public static string GetGenreName(byte genre)
		{
			// A byte is never negative, so only the upper bound needs a check. The array holds 148
			// names, so GetGenreName(17) gives "Rock", GetGenreName(8) gives "Jazz", and every
			// number from 148 to 255, such as 200, gives "".
			return genre < genres.Length ? genres[genre] : "";
		}
	}
}
