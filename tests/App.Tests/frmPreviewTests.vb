Namespace RMSEdit
    Public Class frmPreviewTests

        <Fact>
        Public Sub DisplayMapDrawsTheLandCellInALandColourAndTheRestInWater()
            Dim dat As New String(Chr(0), 192137)
            ' Cell (5, 7) of height 40: rows are stored from y = 127 down, two chars a cell.
            Mid(dat, (127 - 7) * 256 + 5 * 2 + 1, 1) = Chr(40)
            Dim water = Color.FromArgb(135, 155, 226).ToArgb()

            Using form As New frmPreview, map As New Bitmap(384, 384), g = Graphics.FromImage(map)
                form.DisplayMap(g, 3, dat)
                Assert.Equal(Color.FromArgb(100, 70, 30).ToArgb(), map.GetPixel(5 * 3 + 1, 7 * 3 + 1).ToArgb())
                Assert.Equal(water, map.GetPixel(4 * 3 + 1, 7 * 3 + 1).ToArgb())
                Assert.Equal(water, map.GetPixel(5 * 3 + 1, 8 * 3 + 1).ToArgb())
                Assert.Equal(water, map.GetPixel(383, 383).ToArgb())
            End Using
        End Sub

        <Fact>
        Public Sub TheOlderScreenShowsAndGeneratesWithItsResources()
            Using form As New frmPreview
                form.Show()
                Dim stats = form.Controls.Find("txtStats", True)(0)
                ' Generating paints the GenMap image over the map.
                CType(form.Controls.Find("btnGenerate", True)(0), Button).PerformClick()
                Assert.StartsWith("Land : 0 (0%)", stats.Text)
                Assert.Equal("Generate Map", form.Controls.Find("btnGenerate", True)(0).Text)
            End Using
        End Sub
    End Class
End Namespace
