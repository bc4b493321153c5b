// Stand-in for Ted.PopMapViewer, the map view control from an outside library that can't be had
// here. It has only the members PreviewForm uses: it draws the land block of a map (.dat) as
// squares of MapScale pixels, water in WaterColour and land in LandHue and LandSat, lighter as it
// rises, and scrolls with wrapping when dragged with the left button.
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Ted
{
	public class PopMapViewer : Control
	{
		private string mapFilename;
		private Point mapStartPos;
		private Point dragFrom;
		private Bitmap image;

		public PopMapViewer()
		{
			this.DoubleBuffered = true;
		}

		public byte LandHue { get; set; }

		public byte LandSat { get; set; }

		public Color WaterColour { get; set; }

		/// <summary>
		/// A file name loads that map; null loads none.
		/// </summary>
		public string MapFilename
		{
			get { return mapFilename; }
			set
			{
				mapFilename = value;
				if (value != null)
					ReadMap(File.ReadAllBytes(value));
			}
		}

		/// <summary>
		/// The scroll offset of the map's top left, in pixels, wrapping at 128 cells.
		/// </summary>
		public Point MapStartPos
		{
			get { return mapStartPos; }
			set
			{
				int size = 128 * MapScale;
				mapStartPos = new Point((value.X % size + size) % size, (value.Y % size + size) % size);
				Invalidate();
			}
		}

		/// <summary>
		/// Pixels a cell: the width of the control over 128 cells, at least 1.
		/// </summary>
		public int MapScale
		{
			get { return Math.Max(1, Width / 128); }
		}

		/// <summary>
		/// Reads the land of a map: 128 x 128 heights, two bytes each, low byte first, rows stored
		/// from y = 127 down to y = 0 with x varying fastest. y = 0 is drawn at the top.
		/// </summary>
		public void ReadMap(byte[] dat)
		{
			int scale = MapScale;
			Bitmap newImage = new Bitmap(128 * scale, 128 * scale);
			using (Graphics g = Graphics.FromImage(newImage))
			{
				for (int y = 0; y < 128; y++)
				{
					for (int x = 0; x < 128; x++)
					{
						int offset = ((127 - y) * 128 + x) * 2;
						int height = dat[offset] + dat[offset + 1] * 256;
						using (SolidBrush brush = new SolidBrush(height == 0 ? WaterColour : LandColour(height)))
						{
							g.FillRectangle(brush, x * scale, y * scale, scale, scale);
						}
					}
				}
			}
			if (image != null)
				image.Dispose();
			image = newImage;
			Invalidate();
		}

		/// <summary>
		/// LandHue and LandSat on a 0 to 255 scale; the lightness rises with the height from a
		/// quarter to nine tenths, reaching the top at 255.
		/// </summary>
		private Color LandColour(int height)
		{
			double h = LandHue / 255.0 * 6, s = LandSat / 255.0;
			double l = 0.25 + 0.65 * Math.Min(height, 255) / 255.0;
			double c = (1 - Math.Abs(2 * l - 1)) * s;
			double x = c * (1 - Math.Abs(h % 2 - 1));
			double[] rgb = h < 1 ? new[] { c, x, 0 } : h < 2 ? new[] { x, c, 0 } : h < 3 ? new[] { 0, c, x }
				: h < 4 ? new[] { 0, x, c } : h < 5 ? new[] { x, 0, c } : new[] { c, 0, x };
			double m = l - c / 2;
			return Color.FromArgb((int)((rgb[0] + m) * 255), (int)((rgb[1] + m) * 255), (int)((rgb[2] + m) * 255));
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			if (image == null)
				return;
			// Drawn four times so the wrapped parts fill the view.
			for (int x = -mapStartPos.X; x < Width; x += image.Width)
				for (int y = -mapStartPos.Y; y < Height; y += image.Height)
					e.Graphics.DrawImageUnscaled(image, x, y);
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);
			dragFrom = e.Location;
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);
			if (e.Button == MouseButtons.Left)
			{
				MapStartPos = new Point(mapStartPos.X + dragFrom.X - e.X, mapStartPos.Y + dragFrom.Y - e.Y);
				dragFrom = e.Location;
			}
		}
	}
}
