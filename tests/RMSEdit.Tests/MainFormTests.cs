/*
 * Tests drive MainForm through its internal members: compiling, saving and opening files, the
 * caret's syntax tip, find and replace, and the map generator window. Each test gets a new form,
 * shown at once, and a new temporary folder, and Dispose removes both. CompileScript and SaveFile
 * write their outcome to lblError, which the tests read back. Calls that raise modal message boxes
 * run inside ClosingMessageBoxes, which closes each box and counts it.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace RMSEdit
{
	public class MainFormTests : IDisposable
	{
		private readonly MainForm form = new MainForm();
		/// <summary>
		/// A random folder under the temp path, made when the test class is built; Dispose deletes
		/// it with everything saved into it.
		/// </summary>
		private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;

		public MainFormTests()
		{
			// Under Mono the editor moves its caret and selection only once its window shows.
			form.Show();
		}

		public void Dispose()
		{
			form.Dispose();
			Directory.Delete(dir, true);
		}

		[Fact]
		public void CompileListsErrorsByLineOrHandsTheScriptToTheMapGenerator()
		{
			form.txtScript.Text = "Island: 3, BLOB, 30, 15, 10, 10, 117, 117\nBogus: 1\nSmooth: 1, 2";
			Assert.False(form.CompileScript());
			Assert.Equal("Line: 2 Unknown command" + Environment.NewLine + "Line: 3 Wrong number of arguments", form.lblError.Text);
			// A failed compile leaves RmsBuffer untouched, so the map generator still has nothing.
			Assert.Null(form.preview.RmsBuffer);

			form.txtScript.Text = "Island: 3, BLOB, 30, 15, 10, 10, 117, 117";
			Assert.True(form.CompileScript());
			Assert.Equal("Compiled Successfully!", form.lblError.Text);
			// 6100 bytes is the only .rms size OpenFile accepts.
			Assert.Equal(6100, form.preview.RmsBuffer.Length);
			// The editor keeps its own text, not the lowercased, substituted copy.
			Assert.Equal("Island: 3, BLOB, 30, 15, 10, 10, 117, 117", form.txtScript.Text);
		}

		[Fact]
		public void AScriptSavedAsRmsOpensAgainWithTheSameCommands()
		{
			string rms = Path.Combine(dir, "map.rms");
			form.txtScript.Text = "Island: 3, BLOB, 30, 15, 10, 10, 117, 117\nGod: ON";
			Assert.True(form.SaveFile(rms));
			Assert.Equal(6100, new FileInfo(rms).Length);

			form.txtScript.Text = String.Empty;
			Assert.True(form.OpenFile(rms));
			Assert.Equal(new[] { "Island:3,0,30,15,10,10,117,117", "God:ON" }, form.txtScript.Lines.Skip(3).Where(l => l.Length > 0));
		}

		[Fact]
		public void ARmsIsSavedOnlyWhenItCompiles()
		{
			string rms = Path.Combine(dir, "map.rms");
			form.txtScript.Text = "Island: 1";
			// Too few arguments, so SaveFile returns before SaveScript and no file is written.
			Assert.False(form.SaveFile(rms));
			Assert.False(File.Exists(rms));
			Assert.Equal("Line: 1 Wrong number of arguments", form.lblError.Text);
		}

		[Fact]
		public void TextIsSavedAndOpenedAsItIsAndARmsOfAnotherSizeIsRefused()
		{
			string txt = Path.Combine(dir, "map.txt");
			string text = "// My map\nIsland: 1, RAGGED, 20, 15, 10, 10, 117, 117";
			form.txtScript.Text = text;
			Assert.True(form.SaveFile(txt));
			Assert.Equal(text, File.ReadAllText(txt));
			// The folder does not exist, so the save fails and SaveFile reports false.
			Assert.False(form.SaveFile(Path.Combine(dir, "missing", "map.txt")));

			form.txtScript.Text = String.Empty;
			Assert.True(form.OpenFile(txt));
			Assert.Equal(text, form.txtScript.Text);

			string wrongSize = Path.Combine(dir, "wrong.rms");
			File.WriteAllBytes(wrongSize, new byte[6101]);
			// A failed open returns before the editor's text is replaced, so the earlier text
			// stays.
			Assert.False(form.OpenFile(wrongSize));
			Assert.Equal(text, form.txtScript.Text);
		}

		[Fact]
		public void TheCaretShowsTheSyntaxOfItsLineUpToTheCaret()
		{
			form.txtScript.Text = "Island: 3, BLOB, 30, 15, 10, 10, 117, 117\nRSGen: BLUE, 2";
			// Three characters before the end puts the caret just after BLUE. The SelectionChanged
			// handler passes "RSGen: BLUE" to the tip, so the first argument, Tribe, is current.
			form.txtScript.SelectionStart = form.txtScript.TextLength - 3;

			// The tip's text is the RichTextBox that is its first child control.
			RichTextBox tip = (RichTextBox)form.syntaxTip.Controls[0];
			Assert.Equal("RSGen:Tribe, Clump, Followers, X1, Y1, X2, Y2", tip.Lines[0]);
			Assert.StartsWith("Tribe: ", tip.Lines[1]);
		}

		[Fact]
		public void FindNextAndReplaceWorkOnTheEditor()
		{
			// Mono's whole-word search takes a comma for part of the word, so the second blob
			// stands in a comment.
			form.txtScript.Text = "Island: 1, BLOB, 30\n// blob island";
			FindReplaceForm find = new FindReplaceForm(form.txtScript);

			find.FindNext("blob", form.txtScript, false, false);
			// "Island: 1, " is 11 characters, so BLOB starts at 11. The next match, in the
			// comment, starts at 23.
			Assert.Equal(11, form.txtScript.SelectionStart);
			find.FindNext("blob", form.txtScript, false, false);
			Assert.Equal(23, form.txtScript.SelectionStart);

			// Only the lowercase blob in the comment changes; BLOB on the first line is left.
			find.FindAndReplace("blob", "RAGGED", form.txtScript, false, true, true);
			Assert.Equal("Island: 1, BLOB, 30\n// RAGGED island", form.txtScript.Text);

			// A match at the caret is found; a Replace that finds nothing leaves the selected text.
			form.txtScript.Select(0, 0);
			Assert.Equal(0, ClosingMessageBoxes(() => find.FindNext("Island", form.txtScript, true, false)));
			Assert.Equal(0, form.txtScript.SelectionStart);
			Assert.Equal(1, ClosingMessageBoxes(() => find.FindAndReplace("zzz", "x", form.txtScript, false, false, false)));
			Assert.Equal("Island: 1, BLOB, 30\n// RAGGED island", form.txtScript.Text);

			// Replace All ends, and reports once, when the replacement holds the text.
			form.txtScript.Text = "Island: 2, BLOB, 30\nIsland: 1, blob, 40";
			// The replacement holds the search text, so each replaced word must be passed over.
			// Both words change, whatever their case, and one box reports the end.
			Assert.Equal(1, ClosingMessageBoxes(() => find.FindAndReplace("blob", "blobs", form.txtScript, true, false, false)));
			Assert.Equal("Island: 2, blobs, 30\nIsland: 1, blobs, 40", form.txtScript.Text);
		}

		[Fact]
		public void ClosingTheMapGeneratorHidesItButAnExitClosesIt()
		{
			form.preview.Show();
			form.preview.Close();
			Assert.False(form.preview.Visible);
			Assert.False(form.preview.IsDisposed);

			FormClosingEventArgs exit = new FormClosingEventArgs(CloseReason.ApplicationExitCall, false);
			// OnFormClosing is protected, so the test calls it through reflection with an
			// ApplicationExitCall reason.
			typeof(Form).GetMethod("OnFormClosing", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(form.preview, new object[] { exit });
			Assert.False(exit.Cancel);
		}

		/// <summary>
		/// Runs action, pressing OK on each message box it shows; returns how many it showed.
		/// </summary>
		private static int ClosingMessageBoxes(Action action)
		{
			int shown = 0;
			// A Windows Forms timer ticks on the UI thread, so it still fires while a message box
			// runs its own modal loop.
			using (Timer timer = new Timer { Interval = 50 })
			{
				timer.Tick += (s, e) =>
				{
					// Each tick closes at most one modal form and counts it. An action that shows
					// no box returns 0.
					foreach (Form box in Application.OpenForms)
						if (box.Modal) { shown++; box.Close(); break; }
				};
				timer.Start();
				action();
			}
			return shown;
		}
	}
}
