using System;
using System.IO;
using System.Reflection;
using ID3Sync.IO;

namespace ID3Sync.Example
{
	/// <summary>
	/// Reads the tag of one MP3, OGG or WMA file, applies field=value arguments and writes them
	/// when given, then prints the seven fields and what the file name parser reads from the path.
	/// </summary>
	public class Program
	{
		private static readonly string[] fields = { "Title", "Artist", "Album", "Track", "Year", "Genre", "Comment" };

		public static int Main(string[] args)
		{
			if (args.Length < 1)
			{
				Console.Error.WriteLine("usage: ID3SyncExample FILE [field=value ...]   fields: " + string.Join(", ", fields));
				return 2;
			}
			string file = Path.GetFullPath(args[0]);
			IMetaParser tag;
			switch (Path.GetExtension(file).ToLowerInvariant())
			{
				case ".mp3": tag = new ID3v2(file); break;
				case ".ogg": tag = new OGG(file); break;
				case ".wma": tag = new WMA(file); break;
				default:
					Console.Error.WriteLine("Only .mp3, .ogg and .wma files are supported.");
					return 2;
			}

			for (int i = 1; i < args.Length; i++)
			{
				int eq = args[i].IndexOf('=');
				PropertyInfo field = eq < 0 ? null : typeof(IMetaParser).GetProperty(args[i].Substring(0, eq), BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
				if (field == null)
				{
					Console.Error.WriteLine("Not a field=value argument: " + args[i]);
					return 2;
				}
				field.SetValue(tag, args[i].Substring(eq + 1), null);
			}
			if (args.Length > 1) tag.WriteTag();

			foreach (string name in fields)
				Console.WriteLine("{0,-8} {1}", name + ":", typeof(IMetaParser).GetProperty(name).GetValue(tag, null));

			// The parser expects Windows-style paths.
			string scheme = Config.GetString("parseFilenameScheme0");
			FilenameParser parser = new FilenameParser(file.Replace('/', '\\'), scheme);
			Console.WriteLine();
			Console.WriteLine("File name read with the scheme \"{0}\":", scheme);
			Console.WriteLine("  Artist: {0}\n  Title:  {1}\n  Album:  {2}\n  Track:  {3}", parser.Artist, parser.Title, parser.Album, parser.Track);
			return 0;
		}
	}
}
