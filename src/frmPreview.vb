' Builds a random map from the compiled script, draws it and saves it as a .dat/.hdr pair. The
' Generate button sets Generating and repaints so the overlay shows. It then runs GenerateMap,
' clears the flag and repaints again. GenerateMap picks the seed, passes strDAT and strHDR to
' RandomMap, and appends the elapsed time to the stats. The paint handler draws strDAT at three
' pixels per cell, and Save writes both buffers unchanged.
Namespace RMSEdit
Public Class frmPreview
    ''' <summary>
    ''' Read by imgMap_Paint; while True the paint adds the GenMap overlay over the map.
    ''' </summary>
    Dim Generating As Boolean = False
    ''' <summary>
    ''' Starts as all Chr(0), so before any generation every height reads 0 and the map paints in
    ''' the water colour.
    ''' </summary>
    Dim strDAT As String = New String(Chr(0), 192137)
    Dim strHDR As String = New String(Chr(0), 161)

    Private Sub btnGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
        btnGenerate.Text = "Generating Map"

        ' The Refresh calls paint right away, so the overlay shows while GenerateMap blocks the UI
        ' thread and goes once the flag is cleared.
        Generating = True
        imgMap.Refresh()
        GenerateMap()
        Generating = False
        imgMap.Refresh()

        btnGenerate.Text = "Generate Map"
    End Sub

    Private Sub GenerateMap()
        Dim RMGen As New RandomMap(prgProgress, txtStats)
        Dim intSeed As Integer
        prgProgress.Visible = True
        lblError.Visible = False

        ' Get a random seed
        If chkSeed.Checked = True Then
            ' txtSeed_TextChanged keeps the text between 0 and 2147483647, so CInt fits an
            ' Integer.
            intSeed = CInt(txtSeed.Text)
        Else
            Dim rndSeed As New System.Random
            ' The upper bound is exclusive, so Integer.MaxValue itself is never drawn.
            intSeed = rndSeed.Next(0, Integer.MaxValue)
            txtSeed.Text = CStr(intSeed)
            txtSeed.Refresh()
        End If

        Dim tStart
        Dim tStop
        tStart = Now

        ' Create the random map
        RMGen.GenerateMap(strDAT, strHDR, rmgRMSEdit.CompiledRMS, cmbPlayers.SelectedIndex, intSeed, lblError, chkStats.Checked)

        tStop = Now
        txtStats.Text &= vbNewLine + vbNewLine + "Time Taken : " + ElapsedTime(tStart, tStop) + " second(s)"

        grpMap.Text = "Generated Map (Seed : " + CStr(intSeed) + ")"

        prgProgress.Visible = False
        lblError.Visible = True

        imgMap.Refresh()
    End Sub

    ''' <summary>
    ''' Counts only time of day to the second, ignoring the date. A stop earlier than the start is
    ''' taken as a midnight wrap: 23:59:58 (86398) to 00:00:03 (3) gives 86400 + 3 − 86398 = 5.
    ''' </summary>
    Public Function ElapsedTime(ByVal tStart, ByVal tStop) As String
        Try
            Dim StartSeconds As Integer = Hour(tStart) * 3600 + Minute(tStart) * 60 + Second(tStart)
            Dim StopSeconds As Integer = Hour(tStop) * 3600 + Minute(tStop) * 60 + Second(tStop)
            Dim TotalSeconds As Integer = 0

            If StopSeconds < StartSeconds Then
                TotalSeconds += 86400
            End If

            TotalSeconds += StopSeconds - StartSeconds

            Return TotalSeconds
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Sub imgMap_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles imgMap.Paint
        DisplayMap(e.Graphics, 3, strDAT)

        If Generating = True Then
            e.Graphics.DrawImage(My.Resources.GenMap, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Draws the land block of a map string: 128 x 128 heights, two chars each, low byte first,
    ''' rows stored from y = 127 down to y = 0, as squares of Scale pixels, y = 0 at the top.
    ''' </summary>
    Public Sub DisplayMap(ByVal g As Graphics, ByVal Scale As Integer, ByVal dat As String)
        Dim x, y, height As Integer
        Dim colour As Color
        For y = 0 To 127
            For x = 0 To 127
                ' Each row is 256 chars. For y = 0, x = 1 the row is 127, so the offset is 127 *
                ' 256 + 2 = 32514. The second char is the high byte, multiplied by 256.
                height = Asc(dat((127 - y) * 256 + x * 2)) + Asc(dat((127 - y) * 256 + x * 2 + 1)) * 256
                If height = 0 Then
                    colour = Color.FromArgb(135, 155, 226)
                Else
                    ' Raises red and green with height and caps them at 255. Height 400 gives
                    ' (190, 160, 30).
                    colour = Color.FromArgb(Math.Min(255, 90 + height \ 4), Math.Min(255, 60 + height \ 4), 30)
                End If
                Using brush As New SolidBrush(colour)
                    g.FillRectangle(brush, x * Scale, y * Scale, Scale, Scale)
                End Using
            Next
        Next
    End Sub

    Private Sub btnSaveMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMap.Click
        Dim fdSave As New SaveFileDialog
        Dim szFilename As String

        With fdSave
            .Filter = "Populous Level Files (*.dat)|*.dat"
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                szFilename = .FileName

                ' Save the data
                FileOpen(1, szFilename, OpenMode.Output)
                ' Both files reuse file number 1, so each FileClose must come before the next
                ' FileOpen.
                Print(1, strDAT)
                FileClose(1)

                ' Drops the last four characters, taken as the ".dat" the filter adds, and puts
                ' ".hdr" in their place.
                szFilename = szFilename.Remove(szFilename.Length - 4, 4)
                szFilename = szFilename + ".hdr"

                ' Save the header
                FileOpen(1, szFilename, OpenMode.Output)
                Print(1, strHDR)
                FileClose(1)

            End If
        End With
    End Sub

    Private Sub chkSeed_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSeed.CheckedChanged
        grpSeed.Enabled = chkSeed.Checked
    End Sub

    Private Sub txtSeed_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSeed.KeyPress
        ' Lets digits, "?", backspace and delete through; any other key is swallowed.
        If IsNumeric(e.KeyChar) Or e.KeyChar = "?" Or e.KeyChar = vbBack Or e.KeyChar = Chr(127) Then
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub txtSeed_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSeed.TextChanged
        ' An empty box becomes "0", so Val below always has text to read.
        If txtSeed.Text = "" Then txtSeed.Text = 0
        ' Val takes the leading number, so a character that is no digit, such as "?", drops out.
        Dim lngTemp As Long = Val(txtSeed.Text)
        If lngTemp < 0 Then lngTemp = 0
        ' Clamped to the Integer range so CInt in GenerateMap cannot overflow.
        If lngTemp > 2147483647 Then lngTemp = 2147483647
        txtSeed.Text = CStr(lngTemp)
    End Sub
End Class
End Namespace
