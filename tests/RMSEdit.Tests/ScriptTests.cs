using System;
using System.IO;
using System.Linq;
using Xunit;

namespace RMSEdit
{
	public class ScriptTests : IDisposable
	{
		private readonly Script script = new Script();
		private readonly string rms = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".rms");

		public void Dispose()
		{
			// File.Delete does nothing when the file is missing, so tests that never save need no
			// check.
			File.Delete(rms);
		}

		/// <summary>
		/// Compiles the text, saves it as .rms and returns the command lines of the opened file.
		/// </summary>
		private string[] RoundTrip(string text)
		{
			script.DecompiledScript = text;
			Assert.True(script.CompileScript());
			Assert.True(script.SaveScript(rms));

			Script opened = new Script();
			Assert.True(opened.OpenScript(rms));
			// The first three lines and the blank ones are dropped, leaving one entry for each
			// command.
			return opened.DecompiledScript.Split('\n').Skip(3).Where(l => l.Length > 0).ToArray();
		}

		[Fact]
		public void SpellsAndHutsKeepTheirHighWordThroughRms()
		{
			// Huts: 5 comes back in the same eight-digit hex form as Spells.
			Assert.Equal(new[] { "Spells:0x003FFFFF", "Huts:0x00000005" },
				RoundTrip("Spells: 0x003FFFFF\nHuts: 5"));
		}

		[Fact]
		public void ConstantsRangesAndSwitchesCompileAndOpenAgain()
		{
			// Names in any case, comments and blank lines all compile. Constants come back as
			// numbers, and a RND range keeps its own form.
			Assert.Equal(new[] { "Island:2,1,30,15,10,10,117,117", "RSGen:3,2,3,10,10,RND(100-117),117", "God:OFF" },
				RoundTrip("ISLAND: 2, RAGGED, 30, 15, 10, 10, 117, 117 // two\nRSGen: GREEN, 2, 3, 10, 10, RND(100-117), 117\n\ngod: off"));
			// Windows line endings, and a name that holds a shorter one (STONE_HEAD).
			Assert.Equal(new[] { "Object:1,5,9,0,10,10,117,117", "God:ON" },
				RoundTrip("Object: 1, CATEGORY_SCENERY, SCENERY_STONE_HEAD, 0, 10, 10, 117, 117\r\n\r\nGod: ON\r\n"));
		}

		[Fact]
		public void BlankRecordsAreSkippedWhole()
		{
			// Smooth: 5 in the third record, after two blank ones.
			byte[] bytes = new byte[6100];
			// The rest of the file is zero, which gives the two blank records.
			bytes[122] = 3; bytes[123] = 5; bytes[153] = 5;
			File.WriteAllBytes(rms, bytes);
			Assert.True(script.OpenScript(rms));
			Assert.Equal(new[] { "Smooth:5" }, script.DecompiledScript.Split('\n').Skip(3).Where(l => l.Length > 0));
		}

		[Fact]
		public void AScriptHoldsAtMost100Commands()
		{
			script.DecompiledScript = String.Join("\n", Enumerable.Repeat("Smooth: 1", 100));
			Assert.True(script.CompileScript());
			// 100 commands still fill the fixed 6100 bytes.
			Assert.Equal(6100, script.CompiledScript.Length);

			script.DecompiledScript = String.Join("\n", Enumerable.Repeat("Smooth: 1", 101));
			Assert.False(script.CompileScript());
			// The 101st command gives the only error, reported on its own line.
			Assert.Equal(new[] { "Line: 101 Over 100 commands" }, script.CompileErrors);
		}

		[Fact]
		public void EachFaultyLineIsReportedAndTheOthersStillChecked()
		{
			script.DecompiledScript = "Island: 1, 0, 30\nSmooth: 70000\nSmooth: RND(5)\nSmooth: x\nSmooth: 2";
			Assert.False(script.CompileScript());
			Assert.Equal(new[] {
				"Line: 1 Wrong number of arguments",
				"Line: 2 Argument 1 is too large",
				"Line: 3 Argument 1 Error in RND. Format is RND(1-100)",
				"Line: 4 Syntax error in argument 1" }, script.CompileErrors);
		}
	}
}
