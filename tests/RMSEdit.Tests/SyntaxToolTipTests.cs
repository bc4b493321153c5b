/*
 * Tests drive SyntaxToolTip as MainForm holds it, plus the table of SyntaxCommand that lies behind
 * it. The tip's first line lists a command's arguments, with the current one in bold. Its second
 * line describes that argument, or the command itself once the text is past the last argument.
 * Unknown commands and lines without a colon hide the tip.
 */
using System;
using System.Windows.Forms;
using Xunit;

namespace RMSEdit
{
	public class SyntaxToolTipTests : IDisposable
	{
		// The tip as the main window holds it; under Mono it selects text only while it shows.
		private readonly MainForm form = new MainForm();
		private readonly SyntaxToolTip tip;

		public SyntaxToolTipTests()
		{
			form.Show();
			tip = form.syntaxTip;
		}

		public void Dispose()
		{
			form.Dispose();
		}

		/// <summary>
		/// The tip's text: the RichTextBox that is its first child control.
		/// </summary>
		private RichTextBox Text
		{
			get { return (RichTextBox)tip.Controls[0]; }
		}

		private bool IsBold(string word)
		{
			Text.Select(Text.Lines[0].IndexOf(word), word.Length);
			return Text.SelectionFont.Bold;
		}

		[Fact]
		public void TheTipNamesTheArgumentsWithTheCurrentOneInBoldAndItsDescription()
		{
			// Two commas make the third argument, Size, the current one.
			tip.ShowCommand("Island: 1, 0, ");
			Assert.True(tip.IsShowing);
			Assert.Equal("Island:Quantity, IslandType, Size, Height, X1, Y1, X2, Y2", Text.Lines[0]);
			Assert.True(IsBold("Size"));
			Assert.False(IsBold("Height"));
			Assert.Equal("Size: The largest diameter of an island, in cells.", Text.Lines[1]);

			// Past the last argument the command's own description shows.
			tip.ShowCommand("Smooth: 1, 2");
			Assert.StartsWith("Smooths the land", Text.Lines[1]);
		}

		[Fact]
		public void EveryCommandHasItsArgumentsEachWithADescriptionAndIsFoundWhateverTheCase()
		{
			string[] commands = { "ISLAND", "rsgen", "Smooth", "Wildies", "Trees", "Head", "Object", "Landscape", "Spells", "Huts", "God" };
			// The argument count expected for each command in the same place, and the count of
			// descriptions must match it.
			int[] arguments = { 8, 7, 1, 6, 6, 12, 8, 2, 1, 1, 1 };
			for (int i = 0; i < commands.Length; i++)
			{
				SyntaxCommand cmd = new SyntaxCommand();
				Assert.True(cmd.GetCommandInfo(commands[i]), commands[i]);
				Assert.Equal(commands[i].ToLower(), cmd.CommandName.ToLower());
				Assert.Equal(arguments[i], cmd.ArgumentNames.Length);
				Assert.Equal(arguments[i], cmd.ArgumentDescriptions.Length);
			}
		}

		[Fact]
		public void AnUnknownCommandOrALineWithoutColonShowsNoTip()
		{
			// A valid command shows the tip first, so the next call is seen to hide it, not just
			// to leave it unshown.
			tip.ShowCommand("RSGen:");
			tip.ShowCommand("Bogus: 1");
			Assert.False(tip.IsShowing);

			tip.ShowCommand("RSGen:");
			tip.ShowCommand("RSGen 1, 2");
			Assert.False(tip.IsShowing);
		}
	}
}
