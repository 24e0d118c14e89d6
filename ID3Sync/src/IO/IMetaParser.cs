/*
 * Common contract for tag readers: ReadTag fills the seven text properties from a file, and
 * WriteTag saves them back.
 */
using System.IO;

namespace ID3Sync.IO
{
	public interface IMetaParser
	{
		// File access
		void ReadTag();
		void WriteTag();

		// Accessors
		string Title
		{
			get; set;
		}
		string Artist
		{
			get; set;
		}
		string Album
		{
			get; set;
		}
		string Year
		{
			get; set;
		}
		string Track
		{
			get; set;
		}
		string Genre
		{
			get; set;
		}
		string Comment
		{
			get; set;
		}
	}
}
