using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace RMSEdit
{
	/// <summary>
	/// The main window: the script editor, its syntax tip and the commands on the menu.
	/// </summary>
	public class MainForm : System.Windows.Forms.Form
	{
		private const string FileFilter = "Random Map Scripts (*.rms)|*.rms|Text Files (*.txt)|*.txt|All Files (*.*)|*.*";

		private Script script = new Script();
		// Kept for the life of the window; closing it only hides it.
		internal PreviewForm preview = new PreviewForm();

		private System.Windows.Forms.MenuStrip mnuMain;
		private System.Windows.Forms.ToolStripMenuItem mnuOpen;
		private System.Windows.Forms.ToolStripMenuItem mnuSave;
		private System.Windows.Forms.ToolStripMenuItem mnuCompile;
		private System.Windows.Forms.ToolStripMenuItem mnuMapGenerator;
		private System.Windows.Forms.ToolStripMenuItem mnuFindReplace;
		internal System.Windows.Forms.RichTextBox txtScript;
		internal SyntaxToolTip syntaxTip;
		public System.Windows.Forms.Label lblError;

		public MainForm()
		{
			InitializeComponent();
		}

		protected override void OnShown(EventArgs e)
		{
			base.OnShown(e);
			// Mono's RichTextBox throws on the first layout of a line of mixed fonts unless a line
			// of one font was laid out before, so the tip shows its sample text once.
			syntaxTip.Visible = true;
			syntaxTip.UnShow();
		}

		public void FocusScript()
		{
			txtScript.Focus();
		}

		/// <summary>
		/// Opens a script: a .rms of 6100 bytes is decoded and decompiled, any other file is read
		/// as text. Returns false for a .rms of another size.
		/// </summary>
		internal bool OpenFile(string filename)
		{
			if (!script.OpenScript(filename))
				return false;

			txtScript.Text = script.DecompiledScript;
			return true;
		}

		/// <summary>
		/// A .rms name is compiled first and saved only when that succeeds; any other name saves
		/// the editor's text. Returns false when nothing was saved.
		/// </summary>
		internal bool SaveFile(string filename)
		{
			if (Path.GetExtension(filename) == ".rms")
			{
				if (!CompileScript())
					return false;
			}
			else
			{
				script.DecompiledScript = txtScript.Text;
			}
			return script.SaveScript(filename);
		}

		/// <summary>
		/// Compiles the editor's text, which keeps its own form. On success the map generator gets
		/// the compiled script.
		/// </summary>
		internal bool CompileScript()
		{
			script.DecompiledScript = txtScript.Text;
			if (script.CompileScript())
			{
				lblError.Text = "Compiled Successfully!";
				preview.RmsBuffer = script.CompiledScript;
				return true;
			}
			lblError.Text = String.Join(Environment.NewLine, script.CompileErrors);
			return false;
		}

		private void mnuOpen_Click(object sender, EventArgs e)
		{
			OpenFileDialog openDlg = new OpenFileDialog();
			openDlg.Filter = FileFilter;

			if (openDlg.ShowDialog(this) == DialogResult.OK && !OpenFile(openDlg.FileName))
			{
				MessageBox.Show("A compiled script must be 6100 bytes long.", "Open Script",
					MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
		}

		private void mnuSave_Click(object sender, EventArgs e)
		{
			SaveFileDialog saveDlg = new SaveFileDialog();
			saveDlg.Filter = FileFilter;

			if (saveDlg.ShowDialog(this) == DialogResult.OK && !SaveFile(saveDlg.FileName))
			{
				MessageBox.Show("The script was not saved.", "Save Script",
					MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
		}

		private void mnuCompile_Click(object sender, EventArgs e)
		{
			CompileScript();
		}

		private void mnuMapGenerator_Click(object sender, EventArgs e)
		{
			preview.Show();
			preview.Activate();
		}

		private void mnuFindReplace_Click(object sender, EventArgs e)
		{
			// Modeless: its buttons carry DialogResult.Cancel, which would close a modal dialog.
			new FindReplaceForm(txtScript).Show(this);
		}

		/// <summary>
		/// Shows the syntax of the command on the caret's line, up to the caret, just under the
		/// caret.
		/// </summary>
		private void txtScript_SelectionChanged(object sender, EventArgs e)
		{
			int caret = txtScript.SelectionStart;
			int lineStart = txtScript.GetFirstCharIndexOfCurrentLine();

			syntaxTip.ShowCommand(txtScript.Text.Substring(lineStart, caret - lineStart));

			Point p = txtScript.GetPositionFromCharIndex(caret);
			syntaxTip.Location = new Point(txtScript.Left + p.X, txtScript.Top + p.Y + txtScript.Font.Height);
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.mnuMain = new System.Windows.Forms.MenuStrip();
			this.mnuOpen = new System.Windows.Forms.ToolStripMenuItem();
			this.mnuSave = new System.Windows.Forms.ToolStripMenuItem();
			this.mnuCompile = new System.Windows.Forms.ToolStripMenuItem();
			this.mnuMapGenerator = new System.Windows.Forms.ToolStripMenuItem();
			this.mnuFindReplace = new System.Windows.Forms.ToolStripMenuItem();
			this.txtScript = new System.Windows.Forms.RichTextBox();
			this.syntaxTip = new SyntaxToolTip();
			this.lblError = new System.Windows.Forms.Label();
			this.mnuMain.SuspendLayout();
			this.SuspendLayout();
			// 
			// mnuMain
			// 
			this.mnuMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
				this.mnuOpen,
				this.mnuSave,
				this.mnuCompile,
				this.mnuMapGenerator,
				this.mnuFindReplace});
			this.mnuMain.Name = "mnuMain";
			this.mnuMain.TabIndex = 0;
			// 
			// mnuOpen
			// 
			this.mnuOpen.Name = "mnuOpen";
			this.mnuOpen.Text = "&Open";
			this.mnuOpen.Click += new System.EventHandler(this.mnuOpen_Click);
			// 
			// mnuSave
			// 
			this.mnuSave.Name = "mnuSave";
			this.mnuSave.Text = "&Save";
			this.mnuSave.Click += new System.EventHandler(this.mnuSave_Click);
			// 
			// mnuCompile
			// 
			this.mnuCompile.Name = "mnuCompile";
			this.mnuCompile.Text = "&Compile";
			this.mnuCompile.Click += new System.EventHandler(this.mnuCompile_Click);
			// 
			// mnuMapGenerator
			// 
			this.mnuMapGenerator.Name = "mnuMapGenerator";
			this.mnuMapGenerator.Text = "&Map Generator";
			this.mnuMapGenerator.Click += new System.EventHandler(this.mnuMapGenerator_Click);
			// 
			// mnuFindReplace
			// 
			this.mnuFindReplace.Name = "mnuFindReplace";
			this.mnuFindReplace.Text = "&Find and Replace";
			this.mnuFindReplace.Click += new System.EventHandler(this.mnuFindReplace_Click);
			// 
			// txtScript
			// 
			this.txtScript.AcceptsTab = true;
			this.txtScript.Dock = System.Windows.Forms.DockStyle.Fill;
			this.txtScript.Font = new System.Drawing.Font("Courier New", 10F);
			this.txtScript.Name = "txtScript";
			this.txtScript.TabIndex = 1;
			this.txtScript.WordWrap = false;
			this.txtScript.SelectionChanged += new System.EventHandler(this.txtScript_SelectionChanged);
			// 
			// syntaxTip
			// 
			this.syntaxTip.Name = "syntaxTip";
			this.syntaxTip.Size = new System.Drawing.Size(640, 60);
			// 
			// lblError
			// 
			this.lblError.AutoSize = true;
			this.lblError.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.lblError.Name = "lblError";
			this.lblError.Padding = new System.Windows.Forms.Padding(3);
			this.lblError.TabIndex = 2;
			// 
			// MainForm
			// 
			this.ClientSize = new System.Drawing.Size(800, 560);
			this.Controls.Add(this.syntaxTip);
			this.Controls.Add(this.txtScript);
			this.Controls.Add(this.lblError);
			this.Controls.Add(this.mnuMain);
			this.MainMenuStrip = this.mnuMain;
			this.Name = "MainForm";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Random Map Script Editor";
			this.mnuMain.ResumeLayout(false);
			this.mnuMain.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
