/*
 * Shows a small yellow panel with the syntax of the command typed on a script line, with the
 * argument being typed in bold. ShowCommand takes the line, and GetCommand reads the command name
 * from the text before the first colon. SyntaxCommand.GetCommandInfo then scans the embedded
 * Syntax XML resource for that command, collecting its description and each argument's name and
 * description. CurrentArg counts commas to choose the argument to highlight, and the panel is
 * resized to fit the text before it is made visible. UnShow hides it again.
 */
using System;
using System.Drawing;
using System.IO;
using System.Xml;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace RMSEdit {
	internal struct SyntaxCommand {

		#region Public Fields

		public string CommandName;
		public string CommandDescription;

		public string[] ArgumentNames;
		public string[] ArgumentDescriptions;

		#endregion


		#region Methods

		/// <summary>
		/// Makes one forward pass over the XML, using flags to track which element is open. Only
		/// Argument and Description elements inside the matching Command are collected. The name is
		/// matched case-insensitively, and the spelling from the XML is stored.
		/// </summary>
		public bool GetCommandInfo(string commandName) {
			bool inCommands = false;
			bool inCurrentCommand = false;
			bool inArgument = false;
			bool inDescription = false;
			List<string> argumentNames = new List<string>();
			List<string> argumentDescriptions = new List<string>();

			// Resetting the name lets the final check report failure when nothing matched, even if
			// this struct held an earlier result.
			CommandName = null;

			string tempCommandName;
			XmlReader reader = XmlReader.Create(new StringReader(Properties.Resources.Syntax));
			while (reader.Read()) {
				switch (reader.NodeType) {
					case XmlNodeType.Element: // The node is an element.
						switch (reader.Name) {
							case "Commands":
								inCommands = true;
								break;
							case "Command":
								if (!inCommands)
									break;

								tempCommandName = reader.GetAttribute("name");
								if (String.Compare(tempCommandName, commandName, true) == 0) {
									CommandName = tempCommandName;
									inCurrentCommand = true;
								} else {
									inCurrentCommand = false;
								}
								break;
							case "Argument":
								if (!inCurrentCommand)
									break;

								argumentNames.Add(reader.GetAttribute("name"));

								inArgument = true;
								break;
							case "Description":
								if (!inCurrentCommand)
									break;

								inDescription = true;
								break;
						}
						break;
					// A Description inside an Argument becomes that argument's description;
					// otherwise it is the command's. Names and descriptions stay paired by index
					// only if each Argument holds exactly one Description text.
					case XmlNodeType.Text:
						if (inDescription) {
							if (inArgument)
								argumentDescriptions.Add(reader.Value);
							else
								CommandDescription = reader.Value;
						}
						break;
					case XmlNodeType.EndElement:
						switch (reader.Name) {
							case "Commands":
								inCommands = false;
								break;
							case "Command":
								inCurrentCommand = false;
								break;
							case "Argument":
								inArgument = false;
								break;
							case "Description":
								inDescription = false;
								break;
						}
						break;
				}
			}

			ArgumentNames = argumentNames.ToArray();
			ArgumentDescriptions = argumentDescriptions.ToArray();

			if (String.IsNullOrEmpty(CommandName))
				return false;

			return true;
		}

		#endregion

		#region Overridden Methods

		public override string ToString() {
			if (String.IsNullOrEmpty(CommandName))
				return "Null";

			return this.CommandName;
		}

		#endregion

	}

	internal class SyntaxToolTip : UserControl {

		#region Private Fields

		private RichTextBox rtf;
		private Font normalFont, argumentFont;

		#endregion

		#region Constructors

		public SyntaxToolTip() {
			normalFont = new Font("Arial", 9F);
			argumentFont = new Font(normalFont, FontStyle.Bold);

			this.rtf = new RichTextBox();
			this.rtf.BorderStyle = BorderStyle.None;
			this.rtf.BackColor = Color.LightYellow;
			this.rtf.Cursor = Cursors.Arrow;
			this.rtf.Font = normalFont;
			this.rtf.Location = new Point(3, 3);
			// Sized from the control's size at construction; the anchor then lets the box grow and
			// shrink with the panel.
			this.rtf.Size = new Size(this.Width - 6, this.Height - 6);
			this.rtf.Text = "Island:Quantity, IslandType, Size, Height";
			this.rtf.ReadOnly = true;
			this.rtf.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;

			this.Visible = false;

			this.Controls.Add(this.rtf);
		}

		#endregion


		#region Methods

		public void ShowCommand(string line) {
			SyntaxCommand? foundCommand = this.GetCommand(line);

			if (foundCommand != null) {
				SyntaxCommand cmd = (SyntaxCommand)foundCommand;

				rtf.Text = String.Empty;

				rtf.SelectionFont = normalFont;
				rtf.AppendText(cmd.CommandName + ':');
				// For "Island: 3, Land" the single comma gives index 1, so the second argument
				// name is drawn bold.
				int currentArg = this.CurrentArg(line);

				for (int i = 0; i < cmd.ArgumentNames.Length; i++) {
					if (currentArg == i) {
						rtf.SelectionFont = argumentFont;
					}
					rtf.AppendText(cmd.ArgumentNames[i]);
					if (currentArg == i) {
						rtf.SelectionFont = normalFont;
					}

					if (i < cmd.ArgumentNames.Length - 1)
						rtf.AppendText(", ");
				}
				rtf.AppendText("\n");

				// Once there are as many commas as arguments or more, no argument is current, so
				// the command's own description is shown instead.
				if (currentArg < cmd.ArgumentNames.Length) {
					rtf.SelectionFont = argumentFont;
					rtf.AppendText(cmd.ArgumentNames[currentArg] + ": ");
					rtf.SelectionFont = normalFont;
					rtf.AppendText(cmd.ArgumentDescriptions[currentArg]);
				} else {
					rtf.AppendText(cmd.CommandDescription);
				}

				// Set the size of the panel
				Point p = rtf.GetPositionFromCharIndex(rtf.TextLength);
				// Height is the text box top plus the y position of the last character plus one
				// line and a margin. For example, 3 + 15 + 15 + 5 = 38.
				int newHeight = rtf.Top + p.Y + rtf.Font.Height + 5;

				this.Size = new Size(this.Width, newHeight);

				this.Visible = true;
				this.Invalidate();
			} else {
				this.UnShow();
			}
		}

		private SyntaxCommand? GetCommand(string line) {
			SyntaxCommand cmd = new SyntaxCommand();
			string commandName;

			// Lines without a colon never name a command, so the panel is hidden.
			int colonIndex = line.IndexOf(':');

			if (colonIndex >= 0) {
				commandName = line.Substring(0, colonIndex);
				commandName = commandName.Trim(' ', '\t');

				if (cmd.GetCommandInfo(commandName)) {
					return cmd;
				}
			}

			return null;
		}

		public void UnShow() {
			this.Visible = false;
		}

		/// <summary>
		/// Every comma on the line counts, including any before the colon.
		/// </summary>
		private int CurrentArg(string line) {
			int ret = 0;

			foreach (char c in line) {
				if (c == ',')
					ret++;
			}

			return ret;
		}

		#endregion

		#region Properties

		public bool IsShowing {
			get { return this.Visible; }
		}

		#endregion

		#region Overridden Methods

		/// <summary>
		/// Sends focus back to the script when the parent is MainForm, so clicking the panel leaves
		/// typing where it was.
		/// </summary>
		protected override void OnEnter(EventArgs e) {
			if (this.Parent is MainForm)
				((MainForm)this.Parent).FocusScript();
		}

		protected override void Dispose(bool disposing) {
			base.Dispose(disposing);
			if (disposing) {
				// Both fonts are created in the constructor and owned by this control, so they are
				// released here.
				normalFont.Dispose();
				argumentFont.Dispose();
			}
		}

		protected override void OnPaintBackground(PaintEventArgs e) {
			base.OnPaintBackground(e);
			e.Graphics.FillRectangle(Brushes.LightYellow, this.PaintBounds);
			e.Graphics.DrawRectangle(Pens.Black, this.PaintBounds);
		}

		private Rectangle PaintBounds {
			// One pixel is taken off the width and height so the right and bottom edges of the
			// black border fall inside the control.
			get { return new Rectangle(0, 0, this.Width - 1, this.Height - 1); }
		}

		#endregion

	}
}
