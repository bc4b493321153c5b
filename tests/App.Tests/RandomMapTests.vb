Namespace RMSEdit
    Public Class RandomMapTests
        Implements IDisposable

        ' The codec that Script.cs encodes with, to hand Generate a script as the program does.
        Private Declare Sub EncodeRMS Lib "PopulousRMG.dll" (ByVal rms() As Byte)

        Private ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName

        Public Sub Dispose() Implements IDisposable.Dispose
            IO.Directory.Delete(Dir, True)
        End Sub

        ''' <summary>
        ''' A compiled script: each command is its type then its values, each stored as both the low
        ''' and the high word of its record.
        ''' </summary>
        Private Shared Function Script(ByVal ParamArray commands As Integer()()) As Byte()
            Dim buffer(6099) As Byte
            For i = 0 To commands.Length - 1
                buffer(i * 61) = commands(i)(0)
                For j = 1 To commands(i).Length - 1
                    BitConverter.GetBytes(CShort(commands(i)(j))).CopyTo(buffer, i * 61 + 1 + (j - 1) * 2)
                    BitConverter.GetBytes(CShort(commands(i)(j))).CopyTo(buffer, i * 61 + 31 + (j - 1) * 2)
                Next
            Next
            Return buffer
        End Function

        <Fact>
        Public Sub GenerateMakesLandAndPlacesTheBaseFromAnEncodedScript()
            Dim rm As New RandomMap
            Dim buffer = Script({1, 1, 0, 30, 15, 10, 10, 117, 117}, {2, 0, 2, 4, 10, 10, 117, 117})
            EncodeRMS(buffer)
            Dim encoded = buffer.Clone()
            rm.RmsBuffer = buffer

            Assert.True(rm.Generate(1, 42))
            Assert.Empty(rm.GetGenerationErrors())
            Assert.Equal(encoded, rm.RmsBuffer)
            Dim dat = rm.DatBuffer
            Assert.Equal(192137, dat.Length)
            Assert.InRange(Array.IndexOf(dat, CByte(15)), 0, 32767)
            ' The base record, the shaman (model 7, category 1) of tribe 0, is the first object, at
            ' char 81988 of the map string.
            Assert.Equal(New Byte() {7, 1, 0}, dat.Skip(81987).Take(3).ToArray())
        End Sub

        <Fact>
        Public Sub TheSameSeedGivesTheSameMap()
            Dim buffer = Script({1, 3, 1, 30, 15, 10, 10, 117, 117}, {5, 5, 0, 0, 0, 127, 127})
            Dim first As New RandomMap With {.RmsBuffer = buffer}
            Dim second As New RandomMap With {.RmsBuffer = buffer}
            first.Generate(0, 7)
            second.Generate(0, 7)
            Assert.Equal(first.DatBuffer, second.DatBuffer)
            second.Generate(0, 8)
            Assert.NotEqual(first.DatBuffer, second.DatBuffer)
        End Sub

        <Fact>
        Public Sub ABaseWithNoLandIsAnError()
            Dim rm As New RandomMap With {.RmsBuffer = Script({2, 0, 2, 4, 10, 10, 117, 117})}
            Assert.False(rm.Generate(1, 1))
            Assert.Equal({"Insufficient land for SOR! "}, rm.GetGenerationErrors())
        End Sub

        <Fact>
        Public Sub ABaseBoxReachingTheGridEdgeStillFindsItsSpot()
            ' Land from x = 100 to the edge; with this seed a spot too near the edge is drawn first.
            Dim rm As New RandomMap With {.RmsBuffer = Script({1, 1, 2, 30, 15, 100, 0, 127, 127}, {2, 0, 2, 0, 120, 60, 127, 67})}
            Assert.True(rm.Generate(1, 1))
            Assert.InRange(rm.DatBuffer(81987 + 4) \ 2, 103, 123)
        End Sub

        <Fact>
        Public Sub AHeadGetsTheSpellOfTheOneRangeDrawn()
            ' Spell ranges 2, 3 and 9; with this seed the first is drawn. The spell record follows the
            ' head's own, and its char 9 is the spell.
            Dim rm As New RandomMap With {.RmsBuffer = Script({1, 1, 2, 30, 15, 10, 10, 117, 117}, {6, 1, 0, 5, 5, 10, 2, 3, 9, 10, 10, 117, 117})}
            Assert.True(rm.Generate(0, 1))
            Assert.Equal(2, rm.DatBuffer(81987 + 55 + 8))
        End Sub

        <Fact>
        Public Sub CalcStatsCountsTheLandAndIslandsOfTheMap()
            ' Two RECTANGLE islands fill their boxes: 10 x 10 cells of height 15 and 5 x 5 of 20.
            Dim rm As New RandomMap With {.RmsBuffer = Script({1, 1, 2, 30, 15, 10, 10, 19, 19}, {1, 1, 2, 30, 20, 50, 50, 54, 54})}
            Assert.True(rm.Generate(0, 3))
            Assert.Equal("Land : 125 (0%)" & vbNewLine & "Islands : 2" & vbNewLine &
                         "Island 1 : 100" & vbNewLine & "Island 2 : 25" & vbNewLine & "Island 3 : 0" & vbNewLine & "Island 4 : 0" & vbNewLine &
                         "Highest Land : 20" & vbNewLine & "Wildies : 0" & vbNewLine & "Trees : 0" & vbNewLine & "Heads : 0" & vbNewLine &
                         "Players : 0" & vbNewLine, rm.CalcStats().ToString())
        End Sub

        <Fact>
        Public Sub SaveMapWritesTheMapAndItsHeader()
            Dim rm As New RandomMap With {.RmsBuffer = Script({9, -1, &H3F}, {10, 5, 0})}
            Assert.True(rm.Generate(2, 1))
            rm.SaveMap(IO.Path.Combine(Dir, "map.dat"))

            Assert.Equal(rm.DatBuffer, IO.File.ReadAllBytes(IO.Path.Combine(Dir, "map.dat")))
            Dim hdr = IO.File.ReadAllBytes(IO.Path.Combine(Dir, "map.hdr"))
            Assert.Equal(616, hdr.Length)
            ' Spells 0x003FFFFF and Huts 5 as 32-bit values, then the player count.
            Assert.Equal(New Byte() {&HFF, &HFF, &H3F, 0, 5, 0, 0, 0}, hdr.Take(8).ToArray())
            Assert.Equal(2, hdr(88))
        End Sub

        <Fact>
        Public Sub SaveMapBeforeAnyGenerationWritesABlankMap()
            Dim rm As New RandomMap
            rm.SaveMap(IO.Path.Combine(Dir, "map.dat"))

            Assert.Equal(New Byte(192136) {}, IO.File.ReadAllBytes(IO.Path.Combine(Dir, "map.dat")))
            Assert.Equal(616, IO.File.ReadAllBytes(IO.Path.Combine(Dir, "map.hdr")).Length)
        End Sub
    End Class
End Namespace
