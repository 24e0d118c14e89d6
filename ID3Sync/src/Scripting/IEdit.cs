/*
 * Script-facing view of one file being edited. It exposes the file's two tags, its filename parser
 * and parsing options, playback control and navigation. It also exposes per-field values, which
 * are picked from tag 1, tag 2, the filename or user input through the Field and Source enums.
 */
using ID3Sync.IO;

namespace ID3Sync.Scripting
{
	public interface IEdit
	{
		string Filename
		{
			get;
		}
		IMetaParser Tag1
		{
			get;
		}
		IMetaParser Tag2
		{
			get;
		}
		FilenameParser FilenameParser
		{
			get;
		}
		FileType Type
		{
			get;
		}
		string OldScheme
		{
			get;
			set;
		}
		string NewScheme
		{
			get;
			set;
		}
		bool FileparserCapitalize
		{
			get;
			set;
		}
		bool FileparserFixWhitespaces
		{
			get;
			set;
		}
		bool GuessScheme
		{
			get;
			set;
		}
		void TogglePlayback();
		void StopPlayback();
		double Position
		{
			get;
			set;
		}
		double Duration
		{
			get;
		}
		int Volume
		{
			get;
			set;
		}
		bool Playing
		{
			get;
		}
		void ShowFreeDB();
		void SaveNext();
		void SaveClose();
		void DeleteNext();
		void Next();
		void Close();
		void SetUserValue(Field field, string text);
		/// <summary>
		/// Supplies one candidate text per source (tag 1, tag 2, filename) for a single field.
		/// </summary>
		void SetValues(Field field, string tag1, string tag2, string file);
		string GetValue(Field field);
		Source GetSelectedSource(Field f);
		void SelectSource(Field f, Source s);
	}
}
