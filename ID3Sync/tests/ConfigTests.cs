/*
 * Drives Config through a fixed order of steps against the real current-user registry. It deletes
 * the key, loads the defaults, saves and reloads a few values, and seeds a replace list by hand.
 * Then it cleans the registry and checks that loading falls back to the defaults and that saving
 * writes nothing. ResourceTests checks that each message key the IO code asks for has text.
 */
using ID3Sync.IO;
using Microsoft.Win32;
using Xunit;

namespace ID3Sync.Tests
{
	/// <summary>
	/// The settings live in the registry of the test run's own HOME. CleanRegistry stops all
	/// registry access for the rest of the process, so one test takes the settings through to it.
	/// </summary>
	public class ConfigTests
	{
		[Fact]
		public void SettingsPersistInTheRegistryUntilCleaned()
		{
			// DeleteSubKeyTree with false does not throw when the key is absent. With the key
			// gone, LoadConfig finds nothing stored, so the asserts below see the defaults.
			Registry.CurrentUser.DeleteSubKeyTree(@"Software\ID3-Sync", false);
			Config.LoadConfig();
			Assert.True(Config.GetBool("fading"));
			Assert.False(Config.GetBool("localFreeDB"));
			Assert.Equal(1000, Config.GetInt("freeDBMergeFactor"));
			Assert.Equal("%A-%T", Config.GetString("parseFilenameScheme0"));
			// A key with no default reads as "" and does not throw.
			Assert.Equal("", Config.GetString("unknown"));

			Config.SetBool("fading", false);
			Config.SetValue("freeDBDocParts", 5);
			Config.SetValue("mp3Folder", "/music");
			Config.SaveConfig();
			// The change is made after SaveConfig and is never saved. LoadConfig rereads the
			// registry and overwrites it, so "/music" comes back.
			Config.SetValue("mp3Folder", "not saved");
			Config.LoadConfig();
			Assert.False(Config.GetBool("fading"));
			Assert.Equal(5, Config.GetInt("freeDBDocParts"));
			Assert.Equal("/music", Config.GetString("mp3Folder"));
			// The false bool is stored in the registry as the integer 0.
			Assert.Equal(0, Registry.CurrentUser.OpenSubKey(@"Software\ID3-Sync").GetValue("fading"));

			// Each value name in this key is text to find and its data is the replacement. ":"
			// becomes " -" and "?" is removed, so "Why: not?" turns into "Why - not".
			using (RegistryKey list = Registry.CurrentUser.CreateSubKey(@"Software\ID3-Sync\FilenameReplaceList"))
			{
				list.SetValue("?", "");
				list.SetValue(":", " -");
			}
			Config.LoadReplaceList();
			Assert.Equal("Why - not", Config.ReplaceIllegalStrings("Why: not?"));

			// From here on registry access is cut off. Loading gives the defaults and an empty
			// replace list, so "a?" stays unchanged, and the later SaveConfig does not recreate
			// the key.
			Config.CleanRegistry();
			Assert.Null(Registry.CurrentUser.OpenSubKey(@"Software\ID3-Sync"));
			Config.LoadConfig();
			Config.LoadReplaceList();
			Assert.True(Config.GetBool("fading"));
			Assert.Equal("a?", Config.ReplaceIllegalStrings("a?"));
			Config.SetValue("mp3Folder", "/elsewhere");
			Config.SaveConfig();
			Assert.Null(Registry.CurrentUser.OpenSubKey(@"Software\ID3-Sync"));
		}
	}

	public class ResourceTests
	{
		[Fact]
		public void EveryMessageTheCodeAsksForHasItsText()
		{
			// The key is passed as the assertion message, so a failure names the key whose text is
			// blank or missing.
			foreach (string key in new[] { "exId3v2Header", "exId3v2HeaderInvalid", "exId3v2ExtHeaderRead", "exId3v2Padding",
				"exId3v2FrameHeadRead", "exId3v2InvalidFrameLength", "exId3v2FrameDataRead", "exId3v2UnknownTag",
				"exId3v2FrameNotExists", "errId3v2Parse", "errTitId3v2", "exOGGNoComment" })
				Assert.False(string.IsNullOrWhiteSpace(Resource.GetString(key)), key);
		}
	}
}
