/*
 * Script-facing view of the main window: the list of files to process, saving and loading that
 * list, and opening the dialogs.
 */
namespace ID3Sync.Scripting
{
	public interface IMain
	{
		string CurrentFile
		{
			get;
		}
		void RemoveCurrentFile();
		void AppendFile(string filename);
		void AppendFilesInDir(string dirname);
		void InsertFile(string filename, int position);
		string GetFile (int index);
		void RemoveFile(int index);
		int FileCount
		{
			get;
		}
		void SaveTodoList();
		void LoadTodoList();
		void ShowOptionsDialog();
		void ShowEditDialog();
		void ShowAboutDialog();
		void ShowHelp();
		void ShowAddFolder();
		void ShowAddFiles();
		void Close();
	} // IMain
} // ID3Sync.Scripting
