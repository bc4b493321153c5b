/*
 * Searches and replaces text in the RichTextBox handed to the constructor, as a fixed-size dialog
 * that stays on top and has no taskbar entry. The three action buttons are enabled only while the
 * find box has text. Each click passes the current find text, replacement and checkbox states to
 * FindNext or FindAndReplace. Both turn the two checkboxes into RichTextBoxFinds flags, call
 * RichTextBox.Find, and let SelectMatch select any hit before acting on the selection. Outcomes
 * are reported through MessageBox.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace RMSEdit
{
	public class FindReplaceForm : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;

		internal System.Windows.Forms.CheckBox chkMatchCase;
		internal System.Windows.Forms.CheckBox chkWholeWord;
		internal System.Windows.Forms.TextBox txtReplace;
		internal System.Windows.Forms.Label lblReplacewith;
		internal System.Windows.Forms.Label lblFindwhat;
		internal System.Windows.Forms.TextBox txtFind;
		internal System.Windows.Forms.Button btnFindNext;
		internal System.Windows.Forms.Button btnReplace;
		internal System.Windows.Forms.Button btnReplaceAll;
		internal System.Windows.Forms.Button btnCancel;

		/// <summary>
		/// Target box for every button handler; it is set once, in the constructor.
		/// </summary>
		private System.Windows.Forms.RichTextBox theRTF;

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FindReplaceForm));
			this.chkMatchCase = new System.Windows.Forms.CheckBox();
			this.chkWholeWord = new System.Windows.Forms.CheckBox();
			this.txtReplace = new System.Windows.Forms.TextBox();
			this.lblReplacewith = new System.Windows.Forms.Label();
			this.lblFindwhat = new System.Windows.Forms.Label();
			this.txtFind = new System.Windows.Forms.TextBox();
			this.btnFindNext = new System.Windows.Forms.Button();
			this.btnReplace = new System.Windows.Forms.Button();
			this.btnReplaceAll = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// chkMatchCase
			// 
			this.chkMatchCase.AutoSize = true;
			this.chkMatchCase.Location = new System.Drawing.Point(7, 112);
			this.chkMatchCase.Name = "chkMatchCase";
			this.chkMatchCase.Size = new System.Drawing.Size(82, 17);
			this.chkMatchCase.TabIndex = 5;
			this.chkMatchCase.Text = "Match case";
			this.chkMatchCase.UseVisualStyleBackColor = true;
			// 
			// chkWholeWord
			// 
			this.chkWholeWord.AutoSize = true;
			this.chkWholeWord.Location = new System.Drawing.Point(7, 89);
			this.chkWholeWord.Name = "chkWholeWord";
			this.chkWholeWord.Size = new System.Drawing.Size(135, 17);
			this.chkWholeWord.TabIndex = 4;
			this.chkWholeWord.Text = "Match whole word only";
			this.chkWholeWord.UseVisualStyleBackColor = true;
			// 
			// txtReplace
			// 
			this.txtReplace.Location = new System.Drawing.Point(85, 50);
			this.txtReplace.Name = "txtReplace";
			this.txtReplace.Size = new System.Drawing.Size(162, 20);
			this.txtReplace.TabIndex = 3;
			// 
			// lblReplacewith
			// 
			this.lblReplacewith.AutoSize = true;
			this.lblReplacewith.Location = new System.Drawing.Point(7, 53);
			this.lblReplacewith.Name = "lblReplacewith";
			this.lblReplacewith.Size = new System.Drawing.Size(72, 13);
			this.lblReplacewith.TabIndex = 2;
			this.lblReplacewith.Text = "Replace with:";
			// 
			// lblFindwhat
			// 
			this.lblFindwhat.AutoSize = true;
			this.lblFindwhat.Location = new System.Drawing.Point(7, 20);
			this.lblFindwhat.Name = "lblFindwhat";
			this.lblFindwhat.Size = new System.Drawing.Size(56, 13);
			this.lblFindwhat.TabIndex = 0;
			this.lblFindwhat.Text = "Find what:";
			// 
			// txtFind
			// 
			this.txtFind.Location = new System.Drawing.Point(85, 17);
			this.txtFind.Name = "txtFind";
			this.txtFind.Size = new System.Drawing.Size(162, 20);
			this.txtFind.TabIndex = 1;
			this.txtFind.TextChanged += new System.EventHandler(this.txtFind_TextChanged);
			// 
			// btnFindNext
			// 
			this.btnFindNext.Anchor = System.Windows.Forms.AnchorStyles.None;
			this.btnFindNext.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnFindNext.Enabled = false;
			this.btnFindNext.Location = new System.Drawing.Point(253, 14);
			this.btnFindNext.Name = "btnFindNext";
			this.btnFindNext.Size = new System.Drawing.Size(75, 23);
			this.btnFindNext.TabIndex = 6;
			this.btnFindNext.Text = "Find Next";
			this.btnFindNext.Click += new System.EventHandler(this.btnFindNext_Click);
			// 
			// btnReplace
			// 
			this.btnReplace.Anchor = System.Windows.Forms.AnchorStyles.None;
			this.btnReplace.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnReplace.Enabled = false;
			this.btnReplace.Location = new System.Drawing.Point(253, 43);
			this.btnReplace.Name = "btnReplace";
			this.btnReplace.Size = new System.Drawing.Size(75, 23);
			this.btnReplace.TabIndex = 7;
			this.btnReplace.Text = "Replace";
			this.btnReplace.Click += new System.EventHandler(this.btnReplace_Click);
			// 
			// btnReplaceAll
			// 
			this.btnReplaceAll.Anchor = System.Windows.Forms.AnchorStyles.None;
			this.btnReplaceAll.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnReplaceAll.Enabled = false;
			this.btnReplaceAll.Location = new System.Drawing.Point(253, 72);
			this.btnReplaceAll.Name = "btnReplaceAll";
			this.btnReplaceAll.Size = new System.Drawing.Size(75, 23);
			this.btnReplaceAll.TabIndex = 8;
			this.btnReplaceAll.Text = "Replace All";
			this.btnReplaceAll.Click += new System.EventHandler(this.btnReplaceAll_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.None;
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(253, 101);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(75, 23);
			this.btnCancel.TabIndex = 9;
			this.btnCancel.Text = "Cancel";
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// FindReplaceForm
			// 
			this.AcceptButton = this.btnFindNext;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(335, 143);
			this.Controls.Add(this.chkMatchCase);
			this.Controls.Add(this.chkWholeWord);
			this.Controls.Add(this.txtReplace);
			this.Controls.Add(this.lblReplacewith);
			this.Controls.Add(this.lblFindwhat);
			this.Controls.Add(this.txtFind);
			this.Controls.Add(this.btnFindNext);
			this.Controls.Add(this.btnReplace);
			this.Controls.Add(this.btnReplaceAll);
			this.Controls.Add(this.btnCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "FindReplaceForm";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Find and Replace";
			this.TopMost = true;
			this.ResumeLayout(false);
			this.PerformLayout();

		}


		public FindReplaceForm(RichTextBox rtf)
		{
			InitializeComponent();

			theRTF = rtf;
		}
		
		public void FindNext(string FindText, RichTextBox txtBox, bool MatchCase, bool WholeWord) 
		{
			int intReturn;
			
			// With the caret at or past the end, for example at 10 in a 10-character text, the
			// search wraps back to the top.
			if(txtBox.SelectionStart >= txtBox.TextLength) 
			{
				txtBox.SelectionStart = 0;
			}
			
			// The four branches differ only in which RichTextBoxFinds flags they combine from the
			// two checkboxes.
			if(MatchCase) 
			{
				if(WholeWord) 
				{
					// Start after the selection, at the caret when nothing is selected, so a repeat
					// press moves on from the current match.
					intReturn = txtBox.Find(FindText, txtBox.SelectionStart + txtBox.SelectionLength, txtBox.TextLength, 
						RichTextBoxFinds.WholeWord | RichTextBoxFinds.MatchCase);
				} 
				else 
				{
					// Example: in "cat cat" with the first "cat" selected (start 0, length 3), the
					// search begins at 3 and finds the match at 4.
					intReturn = txtBox.Find(FindText, txtBox.SelectionStart + txtBox.SelectionLength, txtBox.TextLength, 
						RichTextBoxFinds.MatchCase);
				}
			} 
			else 
			{
				if(WholeWord) 
				{
					intReturn = txtBox.Find(FindText, txtBox.SelectionStart + txtBox.SelectionLength, txtBox.TextLength, 
						RichTextBoxFinds.WholeWord);
				} 
				else 
				{
					intReturn = txtBox.Find(FindText, txtBox.SelectionStart + txtBox.SelectionLength, txtBox.TextLength, 
						RichTextBoxFinds.None);
				}
			}
			
			// On a match, SelectMatch selects it; focusing the box makes the selection visible.
			SelectMatch(txtBox, intReturn, FindText.Length);
			if(intReturn >= 0) 
			{
				txtBox.Focus();
			} 
			else 
			{
				// Nothing was found between the search start and the end; the selection is left
				// unchanged.
				MessageBox.Show("The selected text could not be found!", "Find and Replace", 
					MessageBoxButtons.OK, MessageBoxIcon.Information);
    		}
		}
		
		public void FindAndReplace(string FindText, string ReplaceText, RichTextBox txtBox, 
			bool ReplaceAll, bool MatchCase, bool WholeWord)
		{
			int Find = 0;
			
			// Find without a start position searches from the beginning of the text, so a single
			// Replace acts on the first match in the document.
			if(!ReplaceAll) 
			{
				// A search that finds nothing keeps the selection, so it is emptied first.
				txtBox.SelectionLength = 0;
				if(MatchCase) 
				{
					if(WholeWord) 
					{
						SelectMatch(txtBox, txtBox.Find(FindText, RichTextBoxFinds.WholeWord | RichTextBoxFinds.MatchCase), FindText.Length);
					} 
					else 
					{
						SelectMatch(txtBox, txtBox.Find(FindText, RichTextBoxFinds.MatchCase), FindText.Length);
					}
				} 
				else 
				{
					if(WholeWord) 
					{
						SelectMatch(txtBox, txtBox.Find(FindText, RichTextBoxFinds.WholeWord), FindText.Length);
					} 
					else 
					{
						SelectMatch(txtBox, txtBox.Find(FindText), FindText.Length);
					}
				}
				
				// The match selected by SelectMatch is overwritten with the replacement.
				if(txtBox.SelectionLength > 0) 
				{
					// Assigning SelectedText swaps the selection for the replacement and leaves
					// the caret after the inserted text.
					txtBox.SelectedText = ReplaceText;
				} 
				else 
				{
					MessageBox.Show("The following specified text was not found: " + FindText, 
						"Find and Replace", MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
			} 
			else 
			{
				// The search starts at the beginning of the text, and each pass after the last
				// replacement, so replaced text is not searched again. When a search finds nothing,
				// Find holds the number replaced.
				txtBox.Select(0, 0);
				// Find counts replacements, and the bound only serves as an exit. Example: "aaa"
				// with "a" replaced by "b" gives three passes that each replace. The fourth pass,
				// with Find at 3, finds nothing, reports "3 occurrence(s) replaced" and leaves the
				// loop.
				for(Find = 0;Find <= txtBox.TextLength ; Find ++)
				{
					if(MatchCase) 
					{
						if(WholeWord) 
						{
							SelectMatch(txtBox, txtBox.Find(FindText, txtBox.SelectionStart, RichTextBoxFinds.WholeWord | 
								RichTextBoxFinds.MatchCase), FindText.Length);
						} 
						else 
						{
							SelectMatch(txtBox, txtBox.Find(FindText, txtBox.SelectionStart, RichTextBoxFinds.MatchCase), FindText.Length);
						}
					} 
					else 
					{
						if(WholeWord) 
						{
							SelectMatch(txtBox, txtBox.Find(FindText, txtBox.SelectionStart, RichTextBoxFinds.WholeWord), FindText.Length);
						} 
						else 
						{
							SelectMatch(txtBox, txtBox.Find(FindText, txtBox.SelectionStart, RichTextBoxFinds.None), FindText.Length);
						}
					}
					
					if(txtBox.SelectionLength > 0) 
					{
						txtBox.SelectedText = ReplaceText;
					} 
					else 
					{
						MessageBox.Show(Find + " occurrence(s) replaced", "Find and Replace", 
							MessageBoxButtons.OK, MessageBoxIcon.Information);
						
						// Pushing Find past TextLength ends the loop after the message; the
						// increment keeps it past the bound.
						Find = txtBox.TextLength + 1;
					}
				}
			}
		}

		/// <summary>
		/// Selects the match at index, as .NET's RichTextBox.Find does and Mono's doesn't. A search
		/// that found nothing (-1) leaves the selection as it is.
		/// </summary>
		private static void SelectMatch(RichTextBox txtBox, int index, int length)
		{
			if (index >= 0)
			{
				txtBox.Select(index, length);
			}
		}

		private void btnFindNext_Click(object sender, System.EventArgs e)
		{
			// The checkbox states are read on every click; nothing is cached between searches.
			FindNext(txtFind.Text, theRTF, chkMatchCase.Checked, chkWholeWord.Checked);
		}

		private void btnReplace_Click(object sender, System.EventArgs e)
		{
			FindAndReplace(txtFind.Text, txtReplace.Text, theRTF, false, chkMatchCase.Checked, chkWholeWord.Checked);
		}

		private void btnReplaceAll_Click(object sender, System.EventArgs e)
		{
			FindAndReplace(txtFind.Text, txtReplace.Text, theRTF, true, chkMatchCase.Checked, chkWholeWord.Checked);
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			// btnCancel is also the form's CancelButton, so Escape closes the form the same way.
			this.Close();
		}

		private void txtFind_TextChanged(object sender, System.EventArgs e)
		{
			// The designer starts all three buttons disabled; they are tied to a non-empty find
			// text.
			btnFindNext.Enabled = (txtFind.TextLength > 0);
			btnReplace.Enabled = (txtFind.TextLength > 0);
			btnReplaceAll.Enabled = (txtFind.TextLength > 0);
		}
	}
}
