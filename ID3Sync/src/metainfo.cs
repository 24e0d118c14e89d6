/*
 * Shared enums that name value sources, tag fields and the supported audio file types.
 */
namespace ID3Sync
{
    public enum Source {
        Tag1,
        Tag2,
        File,
        User
    }

    public enum Field
	{
		Title,
		Artist,
		Album,
		Track,
		Comment,
		Year,
		Genre,
		None
	} // Field

	public enum FileType
	{
		MP3,
		OGG,
		WMA
	}
} // ID3Sync
