/*
 * Tests the settings store, the log file and the Windows temp-path helper of ETLogs. The static
 * constructor runs before any test and redirects HOME and the XDG variables, so the settings
 * folder under LocalApplicationData resolves inside the throwaway folder. The first test checks
 * this before it deletes anything. The log tests first store a fresh TempPath setting, and the log
 * is then written under that folder.
 */
using System;
using System.IO;
using Xunit;

namespace ralleTra.Tests
{
	/// <summary>Points HOME and the XDG folders at a fresh temp folder so no test touches real user folders.</summary>
	public class ETLogsTests
	{
		/// <summary>
		/// A new Guid for each run keeps runs from sharing a folder.
		/// </summary>
		static readonly string Home = Path.Combine(Path.GetTempPath(), "ralleTraTests_" + Guid.NewGuid().ToString("N"));

		static ETLogsTests()
		{
			Directory.CreateDirectory(Home);
			Environment.SetEnvironmentVariable("HOME", Home);
			Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Home, "data"));
			Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, "config"));
		}

		static string SettingsDir => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ETSpatialTechniques");

		static string UseTempFolder()
		{
			string dir = Path.Combine(Home, "tmp" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(dir);
			Assert.True(ETLogs.ET_WriteSetting("TempPath", dir));
			return dir;
		}

		[Fact]
		public void SettingIsWrittenFromScratchReadBackAndReplaced()
		{
			// This guard keeps the recursive delete inside the throwaway home.
			Assert.StartsWith(Home, SettingsDir);
			if (Directory.Exists(SettingsDir)) Directory.Delete(SettingsDir, true);

			Assert.True(ETLogs.ET_WriteSetting("Colour", "red"));
			Assert.Equal("red", ETLogs.ET_ReadSetting("Colour"));
			Assert.True(ETLogs.ET_WriteSetting("Size", "3"));
			Assert.True(ETLogs.ET_WriteSetting("Colour", "blue"));

			Assert.Equal("blue", ETLogs.ET_ReadSetting("Colour"));
			Assert.Equal("3", ETLogs.ET_ReadSetting("Size"));
			// A key that was never written reads back as an empty string, not null.
			Assert.Equal("", ETLogs.ET_ReadSetting("Missing"));
		}

		[Fact]
		public void LogEntriesLandInTheStoredTempPathAndAreReadBack()
		{
			string dir = UseTempFolder();
			Assert.Equal(dir, ETLogs.ET_GetTempPath());

			string msg = "first entry", fn = "FuncA";
			Assert.True(ETLogs.ETO_WriteLogEntry(ref msg, ref fn));
			string msg2 = "second entry", fn2 = "FuncB";
			Assert.True(ETLogs.ETO_WriteLogEntry(ref msg2, ref fn2, true));

			Assert.True(File.Exists(Path.Combine(dir, "ETGeoWizards.log")));
			string log = null;
			Assert.True(ETLogs.ETO_ReadLog(ref log));
			// Split on CRLF, the log holds a blank line, the header, a separator line, and then
			// one line for each entry, starting at index 3.
			string[] lines = log.Split(new[] { "\r\n" }, StringSplitOptions.None);
			Assert.Equal("", lines[0]);
			Assert.StartsWith("Begin log  Date: ", lines[1]);
			Assert.Equal("first entry  FuncA", lines[3]);
			// Passing true adds the date and the time after the function name.
			Assert.StartsWith("second entry  FuncB  Date: ", lines[4]);
			Assert.Contains("  Time: ", lines[4]);
		}

		[Fact]
		public void ClearingLeavesOnlyTheHeader()
		{
			UseTempFolder();
			string msg = "entry", fn = "F";
			Assert.True(ETLogs.ETO_WriteLogEntry(ref msg, ref fn));
			Assert.True(ETLogs.ETO_ClearLog());

			string log = null;
			Assert.True(ETLogs.ETO_ReadLog(ref log));
			string[] lines = log.Split(new[] { "\r\n" }, StringSplitOptions.None);
			// The blank line, header and separator make exactly three pieces. That means no entry
			// lines remain and the separator has no trailing CRLF.
			Assert.Equal(3, lines.Length);
			Assert.StartsWith("Begin log", lines[1]);
			Assert.StartsWith("=====", lines[2]);
		}

		/// <summary>
		/// The path is cut just after its Temp segment. A path that ends in Temp is returned whole,
		/// and a path with no Temp segment gives an empty string.
		/// </summary>
		[Theory]
		[InlineData(@"C:\Users\me\AppData\Local\Temp\2", @"C:\Users\me\AppData\Local\Temp")]
		[InlineData(@"C:\Windows\Temp", @"C:\Windows\Temp")]
		[InlineData(@"C:\Data\Work", "")]
		public void TrueWinTempStopsAtTheTempSegment(string path, string expected)
		{
			Assert.Equal(expected, ETLogs.ET_GetTrueWinTemp(path));
		}
	}
}
