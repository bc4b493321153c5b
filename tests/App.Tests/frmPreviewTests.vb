Namespace RMSEdit
    Public Class frmPreviewTests

        <Fact>
        Public Sub DisplayMapDrawsTheLandCellInALandColourAndTheRestInWater()
            ' A map string of DatBuffer length with every char zero, so every cell starts at
            ' height 0.
            Dim dat As New String(Chr(0), 192137)
            ' Cell (5, 7) of height 40: rows are stored from y = 127 down, two chars a cell.
            Mid(dat, (127 - 7) * 256 + 5 * 2 + 1, 1) = Chr(40)
            Dim water = Color.FromArgb(135, 155, 226).ToArgb()

            ' 384 pixels is 128 cells at scale 3.
            Using form As New frmPreview, map As New Bitmap(384, 384), g = Graphics.FromImage(map)
                form.DisplayMap(g, 3, dat)
                ' Each cell fills a 3 x 3 block, so (16, 22) is the middle of cell (5, 7).
                Assert.Equal(Color.FromArgb(100, 70, 30).ToArgb(), map.GetPixel(5 * 3 + 1, 7 * 3 + 1).ToArgb())
                Assert.Equal(water, map.GetPixel(4 * 3 + 1, 7 * 3 + 1).ToArgb())
                Assert.Equal(water, map.GetPixel(5 * 3 + 1, 8 * 3 + 1).ToArgb())
                Assert.Equal(water, map.GetPixel(383, 383).ToArgb())
            End Using
        End Sub

        <Fact>
        Public Sub ASeedBoxHoldingAQuestionMarkKeepsItsNumber()
            Using form As New frmPreview
                Dim seed = form.Controls.Find("txtSeed", True)(0)
                seed.Text = "5?"
                Assert.Equal("5", seed.Text)
            End Using
        End Sub

        <Fact>
        Public Sub DecompileRMSReadsAScriptFileIntoText()
            ' Smooth: 4 in the first record.
            Dim file = IO.Path.GetTempFileName()
            Dim bytes(6099) As Byte
            ' Type 3 with its value 4 stored at both offset 1 and offset 31, the same layout the
            ' Script helper builds.
            bytes(0) = 3 : bytes(1) = 4 : bytes(31) = 4
            IO.File.WriteAllBytes(file, bytes)
            Dim text As String = Nothing
            Assert.True(rmgRMSEdit.DecompileRMS(file, text))
            Assert.Contains("Smooth:4", text)
            IO.File.Delete(file)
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
