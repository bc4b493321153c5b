/*
 * Generates random maps and previews them in a PopMapViewer, using a RandomMap instance held for
 * the form's lifetime. Generate takes the player count from the combo index and the seed from the
 * seed box or a fresh random number. It then calls rm.Generate, lists any errors, draws
 * rm.DatBuffer, and appends statistics if requested. Save writes whatever map rm currently holds,
 * and RmsBuffer lets the owner read or set the script bytes in rm. Key handlers limit the seed box
 * to digits, and a user close only hides the form.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using Ted;

namespace RMSEdit
{
	/// <summary>
	/// Random map preview window.
	/// </summary>
	public class PreviewForm : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Shared by generation, saving and the RmsBuffer property; it holds the script bytes and
		/// the last generated map.
		/// </summary>
		private RandomMap rm = new RandomMap();

		private System.Windows.Forms.TextBox txtStatistics;
		private Ted.PopMapViewer mapViewer;
		private System.Windows.Forms.GroupBox grpGeneratedMap;
		private System.Windows.Forms.GroupBox grpStatistics;
		private System.Windows.Forms.GroupBox grpOptions;
		private System.Windows.Forms.ComboBox cmbPlayers;
		private System.Windows.Forms.CheckBox chkStats;
		private System.Windows.Forms.GroupBox grpSeed;
		private System.Windows.Forms.TextBox txtSeed;
		private System.Windows.Forms.CheckBox chkSeed;
		private System.Windows.Forms.Button btnSaveMap;
		private System.Windows.Forms.Button btnGenerate;
		private System.Windows.Forms.Label lblMousePosition;
		private System.Windows.Forms.Label lblNotice;

		public PreviewForm()
		{
			InitializeComponent();
			// Index 4 is "4 Players"; the items run 0 to 4 in order, so the index equals the
			// player count.
			cmbPlayers.SelectedIndex = 4;
		}

		private void mapViewer_DoubleClick(object sender, System.EventArgs e)
		{
			// Double-clicking scrolls the view back to the map origin.
			mapViewer.MapStartPos = new Point(0, 0);
		}

		private void mapViewer_MouseEnter(object sender, EventArgs e)
		{
			lblMousePosition.Visible = true;
		}

		private void mapViewer_MouseMove(object sender, MouseEventArgs e)
		{
			int mapX, mapY;
			
			// Adds the scroll offset, divides by the scale and wraps at 128. Example: start 300,
			// e.X 150, scale 3 gives 450 / 3 = 150, and 150 % 128 = 22.
			mapX = (mapViewer.MapStartPos.X + e.X) / mapViewer.MapScale % 128;
			mapY = (mapViewer.MapStartPos.Y + e.Y) / mapViewer.MapScale % 128;

			// The position label updates only while no mouse button is held.
			if(e.Button == MouseButtons.None)
			{
				lblMousePosition.Text = String.Format("Mouse Position : {0}, {1}", mapX, mapY);
			}
		}

		private void mapViewer_MouseLeave(object sender, EventArgs e)
		{
			lblMousePosition.Visible = false;
		}

		private void btnGenerate_Click(object sender, System.EventArgs e)
		{
			int players, seed;

			// DoEvents lets the disabled button and the cleared statistics box repaint before the
			// blocking Generate call.
			btnGenerate.Enabled = false;
			txtStatistics.Text = String.Empty;
			Application.DoEvents();

			// obtain options
			if (chkSeed.Checked)
			{
				seed = GetSeed();
			}
			else
			{
				seed = RandomSeed();
			}

			players = cmbPlayers.SelectedIndex;
			grpGeneratedMap.Text = String.Format("Generated Map (Seed : {0})", seed);

			// generate
			bool generateSuccess = rm.Generate(players, seed);

			// On failure the errors are listed, but the map buffer is still read and drawn below.
			if (!generateSuccess)
			{
				string [] errors = rm.GetGenerationErrors();
				for(int loop = 0; loop < errors.Length; loop++)
				{
					txtStatistics.AppendText(String.Format("Error {0}: {1}\n", loop + 1, errors[loop]));
				}
				txtStatistics.AppendText("\n\n\n");
			}
			
			// display generated map
			mapViewer.ReadMap(rm.DatBuffer);
			// Lets the viewer repaint the new map before the statistics are computed.
			Application.DoEvents();

			// display stats
			if (chkStats.Checked)
			{
				// Statistics are appended after any error lines already in the box.
				RandomMap.MapStats stats = rm.CalcStats();
				txtStatistics.AppendText(stats.ToString());
			}

			btnGenerate.Enabled = true;
		}

		private void btnSaveMap_Click(object sender, System.EventArgs e)
		{
			SaveFileDialog saveDlg = new SaveFileDialog();
			
			saveDlg.Title = "Save Random Map";
			saveDlg.Filter = "Populous Map Files (*.dat)|*.dat";

			if (saveDlg.ShowDialog() == DialogResult.OK)
			{
				// Saves rm's current map even if Generate has not been run.
				rm.SaveMap(saveDlg.FileName);
			}
		}

		private void chkSeed_CheckedChanged(object sender, System.EventArgs e)
		{
			// The seed group, and with it the seed box, is usable only while chkSeed is checked.
			grpSeed.Enabled = chkSeed.Checked;
		}

		private void txtSeed_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
		{
			// Only Backspace and numeric characters get through; any other key is marked handled
			// and not inserted.
			Keys key = (Keys)e.KeyChar;

			if (key == Keys.Back)
			{
				return;
			}

			if (Char.IsNumber(e.KeyChar))
			{
				return;
			}

			e.Handled = true;
		}

		private void txtSeed_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			// Ctrl+A, Ctrl+X, Ctrl+C and Ctrl+V are carried out here on the seed box's text and
			// the clipboard.
			if (e.Control)
			{
				if (e.KeyCode == Keys.A)
				{
					txtSeed.SelectAll();
				}
				else if (e.KeyCode == Keys.X)
				{
					if (txtSeed.SelectionLength > 0)
					{
						Clipboard.SetText(txtSeed.SelectedText);
						txtSeed.SelectedText = String.Empty;
					}
				}
				else if (e.KeyCode == Keys.C)
				{
					if (txtSeed.SelectionLength > 0)
					{
						Clipboard.SetText(txtSeed.SelectedText);
					}
				}
				else if ( (e.KeyCode == Keys.V) && (Clipboard.ContainsText()) )
				{
					string ctrlV = Clipboard.GetText();
					bool foundNonNum;

					// remove all non numeric characters
					do
					{
						int loop;
						foundNonNum = false;

						for(loop = 0; loop < ctrlV.Length; loop++)
						{
							if(!Char.IsNumber(ctrlV[loop]))
							{
								ctrlV = ctrlV.Remove(loop, 1);
								foundNonNum = true;
								break;
							}
						}
					} while (foundNonNum);

					// paste it in
					int keptLength = (txtSeed.TextLength - txtSeed.SelectionLength);
					int roomLeft = (txtSeed.MaxLength - keptLength);

					if (roomLeft > 0)
					{
						if (ctrlV.Length > roomLeft)
						{
							ctrlV = ctrlV.Remove(roomLeft, (ctrlV.Length - roomLeft));
						}
						txtSeed.SelectedText = ctrlV;
					}
				}
			}
		}

		private int GetSeed()
		{
			long theSeed;

			// convert to long in case of sign wraparound
			if (txtSeed.TextLength > 0)
			{
				theSeed = Convert.ToInt64(txtSeed.Text);
			}
			else
			{
				theSeed = 0;
			}

			// the maximum seed for generation
			if (theSeed > Int32.MaxValue) 
			{
				theSeed = Int32.MaxValue;
			}

			txtSeed.Text = Convert.ToString(theSeed);

			return (int)theSeed;
		}

		private int RandomSeed()
		{
			int theRandomNumber;
			Random randomSeed = new Random();
			
			// random number between 0 and the maximum seed
			theRandomNumber = randomSeed.Next(0, Int32.MaxValue);

			txtSeed.Text = Convert.ToString(theRandomNumber);

			return theRandomNumber;
		}

		private void PreviewForm_FormClosing(object sender, FormClosingEventArgs e)
		{
			// Closing by the user only hides, so the form and its RandomMap with the last map are
			// kept for the next showing; an exit or shutdown closes it.
			if (e.CloseReason == CloseReason.UserClosing)
			{
				// Cancelling the close keeps the form and rm alive for the next showing.
				this.Hide();
				e.Cancel = true;
			}
		}

		/// <summary>
		/// Reads and writes rm's RmsBuffer directly; the form keeps no buffer of its own.
		/// </summary>
		public byte[] RmsBuffer
		{
			get
			{
				return rm.RmsBuffer;
			}
			set
			{
				rm.RmsBuffer = value;
			}
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Clean Resources
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PreviewForm));
			this.txtStatistics = new System.Windows.Forms.TextBox();
			this.mapViewer = new Ted.PopMapViewer();
			this.grpGeneratedMap = new System.Windows.Forms.GroupBox();
			this.grpStatistics = new System.Windows.Forms.GroupBox();
			this.grpOptions = new System.Windows.Forms.GroupBox();
			this.cmbPlayers = new System.Windows.Forms.ComboBox();
			this.chkStats = new System.Windows.Forms.CheckBox();
			this.grpSeed = new System.Windows.Forms.GroupBox();
			this.txtSeed = new System.Windows.Forms.TextBox();
			this.chkSeed = new System.Windows.Forms.CheckBox();
			this.btnSaveMap = new System.Windows.Forms.Button();
			this.btnGenerate = new System.Windows.Forms.Button();
			this.lblMousePosition = new System.Windows.Forms.Label();
			this.lblNotice = new System.Windows.Forms.Label();
			this.grpGeneratedMap.SuspendLayout();
			this.grpStatistics.SuspendLayout();
			this.grpOptions.SuspendLayout();
			this.grpSeed.SuspendLayout();
			this.SuspendLayout();
			// 
			// txtStatistics
			// 
			this.txtStatistics.Anchor = ((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| (System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right));
			this.txtStatistics.Location = new System.Drawing.Point(6, 19);
			this.txtStatistics.Multiline = true;
			this.txtStatistics.Name = "txtStatistics";
			this.txtStatistics.ReadOnly = true;
			this.txtStatistics.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.txtStatistics.Size = new System.Drawing.Size(190, 226);
			this.txtStatistics.TabIndex = 0;
			// 
			// mapViewer
			// 
			this.mapViewer.LandHue = ((System.Byte)(24));
			this.mapViewer.LandSat = ((System.Byte)(224));
			this.mapViewer.Location = new System.Drawing.Point(6, 19);
			this.mapViewer.MapFilename = null;
			this.mapViewer.MapStartPos = new System.Drawing.Point(0, 0);
			this.mapViewer.Name = "mapViewer";
			this.mapViewer.Size = new System.Drawing.Size(384, 384);
			this.mapViewer.TabIndex = 0;
			this.mapViewer.WaterColour = System.Drawing.Color.FromArgb(((System.Byte)(135)), ((System.Byte)(155)), ((System.Byte)(226)));
			this.mapViewer.DoubleClick += new System.EventHandler(this.mapViewer_DoubleClick);
			this.mapViewer.MouseLeave += new System.EventHandler(this.mapViewer_MouseLeave);
			this.mapViewer.MouseMove += new System.Windows.Forms.MouseEventHandler(this.mapViewer_MouseMove);
			this.mapViewer.MouseEnter += new System.EventHandler(this.mapViewer_MouseEnter);
			// 
			// grpGeneratedMap
			// 
			this.grpGeneratedMap.Controls.Add(this.mapViewer);
			this.grpGeneratedMap.Location = new System.Drawing.Point(12, 12);
			this.grpGeneratedMap.Name = "grpGeneratedMap";
			this.grpGeneratedMap.Size = new System.Drawing.Size(397, 409);
			this.grpGeneratedMap.TabIndex = 0;
			this.grpGeneratedMap.TabStop = false;
			this.grpGeneratedMap.Text = "Generated Map (Seed : 0)";
			// 
			// grpStatistics
			// 
			this.grpStatistics.Controls.Add(this.txtStatistics);
			this.grpStatistics.Location = new System.Drawing.Point(415, 12);
			this.grpStatistics.Name = "grpStatistics";
			this.grpStatistics.Size = new System.Drawing.Size(202, 251);
			this.grpStatistics.TabIndex = 1;
			this.grpStatistics.TabStop = false;
			this.grpStatistics.Text = "Statistics";
			// 
			// grpOptions
			// 
			this.grpOptions.Controls.Add(this.cmbPlayers);
			this.grpOptions.Controls.Add(this.chkStats);
			this.grpOptions.Location = new System.Drawing.Point(415, 269);
			this.grpOptions.Name = "grpOptions";
			this.grpOptions.Size = new System.Drawing.Size(202, 96);
			this.grpOptions.TabIndex = 2;
			this.grpOptions.TabStop = false;
			this.grpOptions.Text = "Options";
			// 
			// cmbPlayers
			// 
			this.cmbPlayers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbPlayers.FormattingEnabled = true;
			this.cmbPlayers.Items.AddRange(new object[] {
															"0 Players",
															"1 Player",
															"2 Players",
															"3 Players",
															"4 Players"});
			this.cmbPlayers.Location = new System.Drawing.Point(6, 19);
			this.cmbPlayers.Name = "cmbPlayers";
			this.cmbPlayers.Size = new System.Drawing.Size(103, 21);
			this.cmbPlayers.TabIndex = 0;
			// 
			// chkStats
			// 
			this.chkStats.AutoSize = true;
			this.chkStats.Checked = true;
			this.chkStats.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkStats.Location = new System.Drawing.Point(6, 46);
			this.chkStats.Name = "chkStats";
			this.chkStats.Size = new System.Drawing.Size(115, 17);
			this.chkStats.TabIndex = 1;
			this.chkStats.Text = "Calculate Statistics";
			this.chkStats.UseVisualStyleBackColor = true;
			// 
			// grpSeed
			// 
			this.grpSeed.Controls.Add(this.txtSeed);
			this.grpSeed.Enabled = false;
			this.grpSeed.Location = new System.Drawing.Point(415, 371);
			this.grpSeed.Name = "grpSeed";
			this.grpSeed.Size = new System.Drawing.Size(202, 48);
			this.grpSeed.TabIndex = 3;
			this.grpSeed.TabStop = false;
			this.grpSeed.Text = "      Seed";
			// 
			// txtSeed
			// 
			this.txtSeed.Anchor = ((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right);
			this.txtSeed.Location = new System.Drawing.Point(6, 20);
			this.txtSeed.MaxLength = 10;
			this.txtSeed.Name = "txtSeed";
			this.txtSeed.Size = new System.Drawing.Size(190, 20);
			this.txtSeed.TabIndex = 0;
			this.txtSeed.Text = "0";
			this.txtSeed.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtSeed_KeyDown);
			this.txtSeed.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtSeed_KeyPress);
			// 
			// chkSeed
			// 
			this.chkSeed.AutoSize = true;
			this.chkSeed.Location = new System.Drawing.Point(425, 372);
			this.chkSeed.Name = "chkSeed";
			this.chkSeed.Size = new System.Drawing.Size(15, 14);
			this.chkSeed.TabIndex = 4;
			this.chkSeed.UseVisualStyleBackColor = true;
			this.chkSeed.CheckedChanged += new System.EventHandler(this.chkSeed_CheckedChanged);
			// 
			// btnSaveMap
			// 
			this.btnSaveMap.Location = new System.Drawing.Point(391, 425);
			this.btnSaveMap.Name = "btnSaveMap";
			this.btnSaveMap.Size = new System.Drawing.Size(110, 29);
			this.btnSaveMap.TabIndex = 7;
			this.btnSaveMap.Text = "Save Map";
			this.btnSaveMap.UseVisualStyleBackColor = true;
			this.btnSaveMap.Click += new System.EventHandler(this.btnSaveMap_Click);
			// 
			// btnGenerate
			// 
			this.btnGenerate.Location = new System.Drawing.Point(507, 425);
			this.btnGenerate.Name = "btnGenerate";
			this.btnGenerate.Size = new System.Drawing.Size(110, 29);
			this.btnGenerate.TabIndex = 8;
			this.btnGenerate.Text = "Generate Map";
			this.btnGenerate.UseVisualStyleBackColor = true;
			this.btnGenerate.Click += new System.EventHandler(this.btnGenerate_Click);
			// 
			// lblMousePosition
			// 
			this.lblMousePosition.AutoSize = true;
			this.lblMousePosition.Location = new System.Drawing.Point(15, 441);
			this.lblMousePosition.Name = "lblMousePosition";
			this.lblMousePosition.Size = new System.Drawing.Size(82, 13);
			this.lblMousePosition.TabIndex = 5;
			this.lblMousePosition.Text = "Mouse Position:";
			this.lblMousePosition.Visible = false;
			// 
			// lblNotice
			// 
			this.lblNotice.AutoSize = true;
			this.lblNotice.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.lblNotice.Location = new System.Drawing.Point(190, 441);
			this.lblNotice.Name = "lblNotice";
			this.lblNotice.Size = new System.Drawing.Size(195, 13);
			this.lblNotice.TabIndex = 6;
			this.lblNotice.Text = "Remember to compile your script.";
			this.lblNotice.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// PreviewForm
			// 
			this.AcceptButton = this.btnGenerate;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(626, 462);
			this.Controls.Add(this.lblNotice);
			this.Controls.Add(this.lblMousePosition);
			this.Controls.Add(this.btnSaveMap);
			this.Controls.Add(this.btnGenerate);
			this.Controls.Add(this.chkSeed);
			this.Controls.Add(this.grpSeed);
			this.Controls.Add(this.grpOptions);
			this.Controls.Add(this.grpStatistics);
			this.Controls.Add(this.grpGeneratedMap);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "PreviewForm";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Map Generator (1.5)";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.PreviewForm_FormClosing);
			this.grpGeneratedMap.ResumeLayout(false);
			this.grpStatistics.ResumeLayout(false);
			this.grpStatistics.PerformLayout();
			this.grpOptions.ResumeLayout(false);
			this.grpOptions.PerformLayout();
			this.grpSeed.ResumeLayout(false);
			this.grpSeed.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
