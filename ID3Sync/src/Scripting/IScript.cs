/*
 * Plugin contract: a script receives an IHost in Initialize and subscribes to its main-window and
 * edit-dialog events. Each event passes the IMain or IEdit it concerns.
 */
namespace ID3Sync.Scripting
{
	public delegate void MainEvent(IMain main);

	public delegate void EditEvent(IEdit edit);

	public interface IHost
	{
		event MainEvent MainLoad;
		event MainEvent MainClose;
		event EditEvent EditLoad;
		event EditEvent EditClose;
		event EditEvent EditDelete;
		event EditEvent EditSave;
		event EditEvent EditNext;
		event EditEvent EditChanged;
	}

	public interface IScript
	{
		string Description
		{
			get;
		}

		void Initialize(IHost host);
	}
}
