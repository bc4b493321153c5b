' Builds a 128 by 128 height map, a block of 55-character object records and a header from 100
' script command slots, drawing every random choice from one seeded generator. GenerateMap resets
' the shared state (Land, the map and header strings, counters and the error flag), runs
' ProcessScript, optionally runs CalcStats, and then packs Land into the front of the map string;
' Generate feeds it from a raw byte buffer. ProcessScript hands each command either to the land
' builders (Island, which marks an outline with TempLandHeight and ends in Fillmap, and Smoothmap)
' or to the placers (PlaceSOR, Wildies, Trees, Create_Head). The placers write through AddObject
' and consult SOR so that objects keep clear of bases. Failures are recorded in strError and
' isError rather than thrown, progress goes to a ProgressBar and a TextBox, and results leave
' through GenerateMap's ByRef arguments, DatBuffer or SaveMap.
Namespace RMSEdit
Public Class RandomMap

    ''' <summary>
    ''' The native script codec that Script.cs imports; it works on the array in place.
    ''' </summary>
    Private Declare Sub DecodeRMS Lib "PopulousRMG.dll" (ByVal rms() As Byte)
    ''' <summary>
    ''' Generate calls this before DecodeRMS, so a buffer that is already plain is read as it is.
    ''' </summary>
    Private Declare Function IsRMSEncoded Lib "PopulousRMG.dll" (ByVal rms() As Byte) As Boolean
    ''' <summary>
    ''' Cells holding this value form the outline of the island being traced; Fillmap turns every
    ''' such cell into the real height before Island returns, so the marker never reaches the
    ''' output.
    ''' </summary>
    Const TempLandHeight As Integer = 65535 'Used temporarilly in the generation process

    ''' <summary>
    ''' Only the constructor that takes a ProgressBar sets this; UpdateProgress moves the bar only
    ''' when it is True, while txtProgress writes to Statistics either way.
    ''' </summary>
    Public HasProgress As Boolean
    Public Progress As System.Windows.Forms.ProgressBar
    Public Statistics As System.Windows.Forms.TextBox

    Dim rand As Random
    ''' <summary>
    ''' Height per cell, indexed (x, y) with 0 to 127 on each axis; every test in this class treats
    ''' 0 as no land, and GenerateMap writes the grid out with y reversed.
    ''' </summary>
    Dim Land(127, 127) As UInt16
    ''' <summary>
    ''' Output image: GenerateMap packs Land into its first 32768 chars, and AddObject writes object
    ''' records at objstart plus LastObjectOffset.
    ''' </summary>
    Dim map As String
    Dim header As String
    ''' <summary>
    ''' Each failure assigns rather than appends, so only the last message survives; isError stays
    ''' True until the next GenerateMap clears it.
    ''' </summary>
    Dim strError As String
    Dim isError As Boolean

    Public Players As Integer
    Public Script As String
    Public MaxProgress As Integer
    Public ProgressText As String
    Public StatsText As String

    ''' <summary>
    ''' Advances by 55 per record, so dividing it by 55 gives the number of records written so far.
    ''' </summary>
    Dim LastObjectOffset As Long
    ''' <summary>
    ''' Set once the record limit in AddObject is passed; every later AddObject then returns at
    ''' once.
    ''' </summary>
    Dim NoObjects As Boolean

    Dim LandAmount, Wildmen, NoofTrees, NoofHeads As Integer
    ''' <summary>
    ''' Islands holds (label, cell count) pairs for CalcStats, with row 0 used as swap space;
    ''' LandChecked holds the island label of each cell.
    ''' </summary>
    Dim Islands(17000, 1), IslandCount, LandChecked(127, 127) As Integer
    Dim Landmass As Long
    ''' <summary>
    ''' Base cell (x, y) for tribes 0 to 3; ProcessScript zeroes all four first, so a tribe without
    ''' a base stays at (0, 0), which CheckSORRange still tests.
    ''' </summary>
    Dim SOR(3, 1) As Byte
    Dim Tribe, RecordObject As Integer
    Dim Generating, Largemap As Boolean
    Dim Version, Author, Description As String

    Dim Stats, GodMode As Boolean
    Dim CurrentLine As String
    Dim Parm(12, 1) As String
    ''' <summary>
    ''' CountRS counts the base commands carried out in this run, so no more than Players bases are
    ''' placed.
    ''' </summary>
    Dim CurrentProgress, CountRS As Integer

    ''' <summary>
    ''' The compiled script that Generate reads: 100 records of 61 bytes, encoded or not.
    ''' </summary>
    Public Property RmsBuffer As Byte()
    ''' <summary>
    ''' Receives the messages of runs started through Generate, which has no label of its own;
    ''' GetGenerationErrors reads it back.
    ''' </summary>
    Dim ErrorLabel As New Label

    ''' <summary>
    ''' Creates controls that no form shows, so the class works without a window; txtProgress still
    ''' writes into the hidden TextBox.
    ''' </summary>
    Public Sub New()
        HasProgress = False
        Progress = New ProgressBar
        Statistics = New TextBox
        ' Zero-filled until the first generation, so a map saved before it is all water.
        map = New String(Chr(0), 192137)
        header = New String(Chr(0), 616)
    End Sub
    ''' <summary>
    ''' The maximum of 200 only lasts until GenerateMap, which rebuilds it from the script.
    ''' </summary>
    Public Sub New(ByRef ProgressB As System.Windows.Forms.ProgressBar, ByRef Stats As System.Windows.Forms.TextBox)
        HasProgress = True
        Progress = ProgressB
        Progress.Value = 0
        Progress.Maximum = 200
        Statistics = Stats
    End Sub
    ''' <summary>
    ''' Returns isError, so True means a failure was recorded, while dat and hdr receive the full
    ''' map and header strings. Land, objects and header are rebuilt from scratch, so a call's
    ''' output depends only on the script, player count and seed.
    ''' </summary>
    Public Function GenerateMap(ByRef dat As String, ByRef hdr As String, ByVal rms As RMS.RandomMapScript, ByVal noplayers As Integer, ByVal seed As Integer, ByRef Errors As Label, Optional ByVal CalculateStats As Boolean = True) As Boolean

        Dim data As String
        Dim i, j As Integer
        Try
            ' Reseeding here makes the whole sequence of rnd draws repeat for the same seed,
            ' script and player count.
            rand = New Random(seed)

            ' Cleared first because the builders read and keep the heights already present, for
            ' example Smoothmap and the enclosure test in Fillmap.
            For i = 0 To 127
                For j = 0 To 127
                    Land(i, j) = 0
                Next
            Next
            ' Player counts outside 0 to 4 become 4: 7 gives 4 and -1 gives 4, while 0 stays 0.
            If noplayers > 4 Or noplayers < 0 Then noplayers = 4
            Players = noplayers

            Generating = True
            NoObjects = False
            LastObjectOffset = 0
            ' Reset before ProcessScript because AddObject writes straight into these strings;
            ' this also drops the objects of a previous run.
            map = New String(Chr(0), 192137)
            header = New String(Chr(0), 616)

            Statistics.Text = "Processing Script" & vbNewLine
            ' Cleared because CalcStats appends to StatsText rather than replacing it.
            StatsText = Nothing
            strError = Nothing
            isError = False
            CurrentProgress = 0
            Wildmen = 0
            NoofTrees = 0
            NoofHeads = 0

            ' Rebuilt from zero: 128 steps for CalcStats, one per row, then ProcessScript adds one
            ' step per command and one per island repeat.
            Progress.Maximum = 0

            'Increment the progress bar depending on whether statistics should also be generated
            If CalculateStats = True Then Progress.Maximum += 128

            ProcessScript(rms)

            If CalculateStats = True Then
                txtProgress("Calculating Statistics")
                CalcStats()

            End If

            ' Packs row by row with y = 127 - j, x from 0 to 127, low byte then high byte per
            ' cell: Land(5, 127) = 15 becomes chars 11 and 12, Chr(15) and Chr(0). The result is
            ' 128 * 128 * 2 = 32768 chars.
            data = Nothing

            For j = 0 To 127
                For i = 0 To 127
                    data = data & Chr(Land(i, 127 - j) Mod 256) & Chr(Land(i, 127 - j) \ 256)
                Next
            Next
            ' Mid overwrites only the first Len(data) chars in place, so the object records
            ' written during ProcessScript further on are kept.
            Mid(map, 1, Len(data)) = data
            dat = map
            hdr = header
            Errors.Text = strError
            ' This replaces the step-by-step log that txtProgress wrote during the run with the
            ' statistics text.
            Statistics.Text = StatsText
            Return isError
        Catch ex As Exception
            ' Any exception that the inner handlers did not catch ends the run here; the partly
            ' built map and header stay in the fields.
            Errors.Text = "Unknown error durirng generation!"
            Return True
        End Try

    End Function
    ''' <summary>
    ''' Generates a map from RmsBuffer, without statistics. Returns True on success.
    ''' </summary>
    Public Function Generate(ByVal players As Integer, ByVal seed As Integer) As Boolean
        Dim rms As New RMS.RandomMapScript
        Dim i, j As Integer
        ' Each of the 100 records is 61 bytes: byte 0 is the command type, bytes 1 to 30 hold
        ' fifteen Int16 FromParameters and bytes 31 to 60 fifteen ToParameters. Example: command 2
        ' starts at 122, so its FromParameters(3) is read from bytes 129 and 130.
        If RmsBuffer IsNot Nothing Then
            ' A copy, since the caller's buffer stays encoded.
            Dim buffer() As Byte = RmsBuffer.Clone()
            ' Decoding works on the clone in place, so RmsBuffer keeps its encoded bytes.
            If IsRMSEncoded(buffer) Then DecodeRMS(buffer)
            For i = 0 To 99
                rms.Commands(i).CommandType = buffer(i * 61)
                For j = 0 To 14
                    rms.Commands(i).FromParameters(j) = BitConverter.ToInt16(buffer, i * 61 + 1 + j * 2)
                    rms.Commands(i).ToParameters(j) = BitConverter.ToInt16(buffer, i * 61 + 31 + j * 2)
                Next
            Next
        End If
        ' Passes Nothing for dat and hdr, since the result stays in map and header for DatBuffer
        ' and SaveMap; statistics are skipped, and the result is inverted because GenerateMap
        ' reports errors.
        Return Not GenerateMap(Nothing, Nothing, rms, players, seed, ErrorLabel, False)
    End Function
    Public Function GetGenerationErrors() As String()
        ' VB's = treats Nothing and "" alike, so a run that ended without a message gives an empty
        ' array rather than one blank entry.
        If ErrorLabel.Text = "" Then Return New String() {}
        Return New String() {ErrorLabel.Text}
    End Function
    ''' <summary>
    ''' The map as the bytes that Chr made of its chars: 192137 of them.
    ''' </summary>
    Public ReadOnly Property DatBuffer() As Byte()
        Get
            Return ToBytes(map)
        End Get
    End Property
    ''' <summary>
    ''' Writes the map to Filename and its header to the same name with the extension .hdr.
    ''' </summary>
    Public Sub SaveMap(ByVal Filename As String)
        ' DatBuffer converts the whole map again on each read.
        System.IO.File.WriteAllBytes(Filename, DatBuffer)
        ' Drops the last four characters and adds .hdr, so level.dat gives level.hdr; a name
        ' shorter than four characters makes String.Remove throw.
        System.IO.File.WriteAllBytes(Filename.Remove(Filename.Length - 4, 4) & ".hdr", ToBytes(header))
    End Sub
    Private Function ToBytes(ByVal text As String) As Byte()
        ' A zero-length string gives a zero-length array, since the upper bound is then -1.
        Dim bytes(text.Length - 1) As Byte
        For i = 0 To text.Length - 1
            bytes(i) = Asc(text(i))
        Next
        Return bytes
    End Function
    ''' <summary>
    ''' Wraps the text CalcStats builds, so it can be passed around and shown through ToString.
    ''' </summary>
    Public Class MapStats
        Private ReadOnly StatsText As String
        Public Sub New(ByVal StatsText As String)
            Me.StatsText = StatsText
        End Sub
        Public Overrides Function ToString() As String
            Return StatsText
        End Function
    End Class
    ''' <summary>
    ''' Runs in two passes over the 100 slots: the first sizes the progress bar, the second executes
    ''' commands in slot order, so later commands see the land and objects of earlier ones. An
    ''' exception stops the remaining commands, but the header is still written.
    ''' </summary>
    Public Sub ProcessScript(ByVal rms As RMS.RandomMapScript)
        ' This local takes the place of the field of the same name, so only the header written
        ' below sees the script's choice.
        Dim GodMode As Boolean

        Dim Spells, Huts As Integer

        Dim IslandRepeats(99) As Integer
        Dim i, j As Integer
        ' Bases from a previous run are forgotten here, so CheckSORRange and the base count start
        ' empty.
        CountRS = 0
        For i = 0 To 3
            SOR(i, 0) = 0
            SOR(i, 1) = 0
        Next
        Dim ObjectTemplate As String
        Dim FrqWil, FrqTree As Single
        Dim HeadSpell As Integer
        Dim Landscape, TreeStyle As Byte
        Dim SpellsLow() As Byte
        Dim SpellsHigh() As Byte
        Dim HutsLow() As Byte
        Dim HutsHigh() As Byte
        For i = 0 To 99
            If rms.Commands(i).CommandType = 1 Then 'Land:Island
                ' Repeat counts are drawn in this first pass, before any land exists, so they take
                ' the first random numbers and fix how many islands each command builds.
                IslandRepeats(i) = rnd(rms.Commands(i).FromParameters(0), rms.Commands(i).ToParameters(0))
                Progress.Maximum += IslandRepeats(i)
            ElseIf rms.Commands(i).CommandType > 0 And rms.Commands(i).CommandType < 12 Then
                ' Types 2 to 11 add one step each; type 0 and types above 11 are skipped by both
                ' passes.
                Progress.Maximum += 1
            End If
        Next
        Try

            For i = 0 To 99
                Select Case rms.Commands(i).CommandType
                    Case 1 ' Land:Island
                        txtProgress("Creating Land/Lakes")
                        For j = 1 To IslandRepeats(i) 'Times to create an Island
                            ' Parameters 1 to 3 give island type, diameter and height, the corner
                            ' range is fixed at 3 to 15, and parameters 4 to 7 give the box X1,
                            ' Y1, X2, Y2. Each repeat draws new values.
                            Island(rnd(rms.Commands(i).FromParameters(1), rms.Commands(i).ToParameters(1)), rnd(rms.Commands(i).FromParameters(2), rms.Commands(i).ToParameters(2)), rnd(rms.Commands(i).FromParameters(3), rms.Commands(i).ToParameters(3)), 3, 15, rnd(rms.Commands(i).FromParameters(4), rms.Commands(i).ToParameters(4)), rnd(rms.Commands(i).FromParameters(5), rms.Commands(i).ToParameters(5)), rnd(rms.Commands(i).FromParameters(6), rms.Commands(i).ToParameters(6)), rnd(rms.Commands(i).FromParameters(7), rms.Commands(i).ToParameters(7)))
                        Next
                    Case 2 ' Object:RSGen
                        ' Base commands beyond the player count are skipped without drawing any
                        ' random numbers.
                        If CountRS < Players Then
                            CountRS = CountRS + 1
                            txtProgress("Creating Reincarnation site")
                            ' A tribe outside 0 to 3 makes PlaceSOR do nothing, and the SOR index
                            ' below then throws, which the Catch turns into an error for this
                            ' command.
                            Tribe = rnd(rms.Commands(i).FromParameters(0), rms.Commands(i).ToParameters(0))
                            Dim GenClump As Integer
                            GenClump = rnd(rms.Commands(i).FromParameters(1), rms.Commands(i).ToParameters(1))
                            ' Parameter 2 is the number of starting wildmen and parameters 3 to 6
                            ' the search box.
                            PlaceSOR(Tribe, rnd(rms.Commands(i).FromParameters(2), rms.Commands(i).ToParameters(2)), rnd(rms.Commands(i).FromParameters(3), rms.Commands(i).ToParameters(3)), rnd(rms.Commands(i).FromParameters(4), rms.Commands(i).ToParameters(4)), rnd(rms.Commands(i).FromParameters(5), rms.Commands(i).ToParameters(5)), rnd(rms.Commands(i).FromParameters(6), rms.Commands(i).ToParameters(6)))
                            ' Levels a square of side 2 * GenClump + 1 around the base to the base
                            ' cell's height, skipping cells off the grid. Example: GenClump 2 with
                            ' a base at (40, 50) of height 15 sets x 38 to 42, y 48 to 52 to 15.
                            For x = (Me.SOR(Tribe, 0) - GenClump) To Me.SOR(Tribe, 0) + GenClump
                                For y = Me.SOR(Tribe, 1) - GenClump To Me.SOR(Tribe, 1) + GenClump
                                    If x >= 0 And x <= 127 And y >= 0 And y <= 127 Then
                                        Me.Land(x, y) = Land(Me.SOR(Tribe, 0), Me.SOR(Tribe, 1))
                                    End If
                                Next
                            Next
                        End If
                    Case 3 ' Land:Smooth
                        txtProgress("Smoothing Land")
                        Smoothmap(rnd(rms.Commands(i).FromParameters(0), rms.Commands(i).ToParameters(0)))
                    Case 4 ' Object:Wildies
                        txtProgress("Creating Wildies")
                        ' Parameter 1 becomes a fraction and parameter 0 the whole part of a
                        ' percentage: a draw of 25 shrinks to 0.25, and a whole part of 3 gives
                        ' 3.25. A draw of 0 adds no fraction.
                        FrqWil = rnd(rms.Commands(i).FromParameters(1), rms.Commands(i).ToParameters(1))
                        Do While FrqWil >= 1
                            FrqWil /= 10
                        Loop
                        FrqWil += rnd(rms.Commands(i).FromParameters(0), rms.Commands(i).ToParameters(0))
                        ' Parameters 2 to 5 give the box X1, Y1, X2, Y2.
                        Wildies(FrqWil, rnd(rms.Commands(i).FromParameters(2), rms.Commands(i).ToParameters(2)), rnd(rms.Commands(i).FromParameters(3), rms.Commands(i).ToParameters(3)), rnd(rms.Commands(i).FromParameters(4), rms.Commands(i).ToParameters(4)), rnd(rms.Commands(i).FromParameters(5), rms.Commands(i).ToParameters(5)))
                    Case 5 ' Object:Trees
                        txtProgress("Creating Trees")
                        FrqTree = rnd(rms.Commands(i).FromParameters(1), rms.Commands(i).ToParameters(1))
                        Do While FrqTree >= 1
                            FrqTree /= 10
                        Loop
                        ' Same percentage scheme as for wildmen: for example draws of 7 and 1 give
                        ' 1.7.
                        FrqTree += rnd(rms.Commands(i).FromParameters(0), rms.Commands(i).ToParameters(0))
                        Trees(FrqTree, rnd(rms.Commands(i).FromParameters(2), rms.Commands(i).ToParameters(2)), rnd(rms.Commands(i).FromParameters(3), rms.Commands(i).ToParameters(3)), rnd(rms.Commands(i).FromParameters(4), rms.Commands(i).ToParameters(4)), rnd(rms.Commands(i).FromParameters(5), rms.Commands(i).ToParameters(5)))
                    Case 6 ' Object:Head
                        txtProgress("Creating Stone Heads")
                        ' Picks one of three spell ranges, parameters 5, 6 or 7, with equal
                        ' chance.
                        HeadSpell = rnd(1, 3)
                        If HeadSpell = 1 Then
                            HeadSpell = rnd(rms.Commands(i).FromParameters(5), rms.Commands(i).ToParameters(5))
                        ElseIf HeadSpell = 2 Then
                            HeadSpell = rnd(rms.Commands(i).FromParameters(6), rms.Commands(i).ToParameters(6))
                        ElseIf HeadSpell = 3 Then
                            HeadSpell = rnd(rms.Commands(i).FromParameters(7), rms.Commands(i).ToParameters(7))
                        End If

                        ' Parameters 0 to 4 give head type, base clearance, two trigger values and
                        ' time, and 8 to 10 give X1, Y1 and X2; Y2 keeps the default of 117.
                        Create_Head(rnd(rms.Commands(i).FromParameters(0), rms.Commands(i).ToParameters(0)), rnd(rms.Commands(i).FromParameters(1), rms.Commands(i).ToParameters(1)), rnd(rms.Commands(i).FromParameters(2), rms.Commands(i).ToParameters(2)), rnd(rms.Commands(i).FromParameters(3), rms.Commands(i).ToParameters(3)), rnd(rms.Commands(i).FromParameters(4), rms.Commands(i).ToParameters(4)), HeadSpell, rnd(rms.Commands(i).FromParameters(8), rms.Commands(i).ToParameters(8)), rnd(rms.Commands(i).FromParameters(9), rms.Commands(i).ToParameters(9)), rnd(rms.Commands(i).FromParameters(10), rms.Commands(i).ToParameters(10)))

                    Case 7 ' Object:Object
                        txtProgress("Creating Custom Objects") 'not tested
                        Dim noofitems As Integer = rnd(rms.Commands(i).FromParameters(0), rms.Commands(i).ToParameters(0))
                        For j = 1 To noofitems
                            Dim terrainchecker = 0

                            Dim X1, X2, Y1, Y2 As Integer

                            Dim terrx, terry As Integer
                            ' Each try draws a box from parameters 4 to 7 and then a cell inside
                            ' it; a nonzero height counts as true and ends the search.
                            Do
                                X1 = rnd(rms.Commands(i).FromParameters(4), rms.Commands(i).ToParameters(4))
                                X2 = rnd(rms.Commands(i).FromParameters(6), rms.Commands(i).ToParameters(6))
                                terrx = rnd(X1, X2)
                                Y1 = rnd(rms.Commands(i).FromParameters(5), rms.Commands(i).ToParameters(5))
                                Y2 = rnd(rms.Commands(i).FromParameters(7), rms.Commands(i).ToParameters(7))
                                terry = rnd(Y1, Y2)

                                If Land(terrx, terry) Then Exit Do
                                terrainchecker += 1
                                ' After 32001 tries the last cell is used even if it is not land.
                                If terrainchecker > 32000 Then Exit Do
                            Loop


                            ' Three chars drawn from parameters 1 to 3 plus 52 zeros make the
                            ' 55-char record AddObject expects.
                            ObjectTemplate = Chr(rnd(rms.Commands(i).FromParameters(1), rms.Commands(i).ToParameters(1))) & Chr(rnd(rms.Commands(i).FromParameters(2), rms.Commands(i).ToParameters(2))) & Chr(rnd(rms.Commands(i).FromParameters(3), rms.Commands(i).ToParameters(3))) & StrDup(52, Chr(0))
                            AddObject(terrx, terry, ObjectTemplate)
                        Next
                    Case 8 ' Header:Landscape 
                        ' Both values go into Byte variables, so the drawn values must lie in 0 to
                        ' 255.
                        Landscape = rnd(rms.Commands(i).FromParameters(0), rms.Commands(i).ToParameters(0))
                        TreeStyle = rnd(rms.Commands(i).FromParameters(1), rms.Commands(i).ToParameters(1))

                    Case 9 ' Header:Spells
                        ' Only FromParameters are used, so these values are fixed rather than
                        ' drawn. BitConverter gives the low byte first on little-endian hosts, so
                        ' each parameter's two lower bytes go to BytesToInt high before low,
                        ' parameter 1 ahead of parameter 0.
                        SpellsLow = System.BitConverter.GetBytes(rms.Commands(i).FromParameters(0))
                        SpellsHigh = System.BitConverter.GetBytes(rms.Commands(i).FromParameters(1))
                        Spells = BytesToInt(SpellsHigh(1), SpellsHigh(0), SpellsLow(1), SpellsLow(0))

                    Case 10 ' Header:Huts
                        HutsLow = System.BitConverter.GetBytes(rms.Commands(i).FromParameters(0))
                        HutsHigh = System.BitConverter.GetBytes(rms.Commands(i).FromParameters(1))
                        Huts = BytesToInt(HutsHigh(1), HutsHigh(0), HutsLow(1), HutsLow(0))

                    Case 11 ' Header:God
                        ' Converted to Boolean: a draw of 0 gives False and any other value True.
                        GodMode = rnd(rms.Commands(i).FromParameters(0), rms.Commands(i).ToParameters(0))

                End Select
            Next
            If isError = False Then
                txtProgress("Script processing OK")
            End If
        Catch ex As Exception
            isError = True
            ' i still holds the failing slot, so the message numbers commands from 1: slot 4 is
            ' reported as command 5.
            strError = "Error on command : " & i + 1 & " (" & TypeCommand(rms.Commands(i).CommandType) & ")"

        End Try
        txtProgress("Creating Header")
        ' Runs after the Catch, so a header is written even when processing stopped early, using
        ' whatever header values were read by then.
        Createheader(Landscape, TreeStyle, Spells, Huts, GodMode)

    End Sub

    ''' <summary>
    ''' Gives the labels for error messages, numbered as in the Select of ProcessScript.
    ''' </summary>
    Private Function TypeCommand(ByVal Type As Integer) As String
        Select Case Type
            Case 1 ' LandAddNaturalWaterIsland
                Return "Land:Island"
            Case 2 ' LandAddPlayerIsland
                Return "Object:RSGen"
            Case 3 ' LandSMOP
                Return "Land:Smooth"
            Case 4 ' ObjectWildies
                Return "Object:Wildies"
            Case 5 ' ObjectTrees
                Return "Object:Trees"
            Case 6 ' ObjectViaTerrain
                Return "Object:Head"
            Case 7 ' ObjectObject
                Return "Object:Object"
            Case 8 ' HeaderLandscape
                Return "Header:Landscape"
            Case 9 ' HeaderSpells
                Return "Header:Spells"
            Case 10 ' HeaderHuts
                Return "Header:Huts"
            Case 11 ' HeaderGod
                Return "Header:God"
            Case Else
                Return "Unknown Command"
        End Select
    End Function

    ''' <summary>
    ''' Marks an outline with TempLandHeight in one of three ways, then Fillmap fills the enclosed
    ''' area and sets it to LandHeight. A LandHeight of 0 therefore clears an area back to no land.
    ''' </summary>
    Private Sub Island(Optional ByVal IslandType As Integer = 0, Optional ByVal MaxIslandDiameter As Integer = 30, Optional ByVal LandHeight As Integer = 15, Optional ByVal LowCorners As Byte = 6, Optional ByVal HighCorners As Byte = 15, Optional ByVal X1 As Integer = 10, Optional ByVal Y1 As Integer = 10, Optional ByVal X2 As Integer = 117, Optional ByVal Y2 As Integer = 117)
        Dim CornerCount As Byte
        Dim CornerLoc(255, 1), IslandLoc(1, 1) As Integer
        Dim Xdiff, Ydiff, Xhold, Yhold, Dirholder, IslandCounter, i, MaxLandSpaces, GoRound As Integer
        Dim Direction As String

        ' Only the low corner is clamped into the grid; corners given in reverse order are
        ' swapped.
        If X1 > 127 Then X1 = 127
        If X1 < 0 Then X1 = 0
        If Y1 > 127 Then Y1 = 127
        If Y1 < 0 Then Y1 = 0
        If X1 > X2 Then
            Xhold = X2
            X2 = X1
            X1 = Xhold
        End If
        If Y1 > Y2 Then
            Xhold = Y2
            Y2 = Y1
            Y1 = Xhold
        End If

        ' The diameter shrinks to fit the box: a box 20 wide and 40 high limits a requested 30 to
        ' 20.
        If MaxIslandDiameter > (X2 - X1) Then MaxIslandDiameter = (X2 - X1)
        If MaxIslandDiameter > (Y2 - Y1) Then MaxIslandDiameter = (Y2 - Y1)
        ' Target cell count for the circle type: a diameter of 30 gives 900 \ 4 = 225, and pi *
        ' 225 rounds to 707.
        MaxLandSpaces = (Math.PI * (MaxIslandDiameter * MaxIslandDiameter \ 4))

        Select Case IslandType
            Case 1 'Polygon
                ' The corner count is kept within 3 to 40, which fits the 256 rows of CornerLoc.
                If LowCorners < 3 Then LowCorners = 3
                If HighCorners > 40 Then HighCorners = 40
                CornerCount = rnd(LowCorners, HighCorners)

                ' Corner 0 is the start and end of the outline; the other corners are redrawn
                ' until each axis lies within MaxIslandDiameter of it.
                CornerLoc(0, 0) = rnd(X1, X2)
                CornerLoc(0, 1) = rnd(Y1, Y2)

                For IslandCounter = 1 To CornerCount
                    Do
                        CornerLoc(IslandCounter, 0) = rnd(X1, X2)
                    Loop While (Math.Abs(CornerLoc(IslandCounter, 0) - CornerLoc(0, 0)) > MaxIslandDiameter)
                    Do
                        CornerLoc(IslandCounter, 1) = rnd(Y1, Y2)
                    Loop While (Math.Abs(CornerLoc(IslandCounter, 1) - CornerLoc(0, 1)) > MaxIslandDiameter)
                Next

                IslandLoc(1, 0) = CornerLoc(0, 0)
                IslandLoc(1, 1) = CornerLoc(0, 1)

                Land(CornerLoc(0, 0), CornerLoc(0, 1)) = 15
                'Trace lines between points
                For IslandCounter = 1 To CornerCount
                    ' Targets run from corner 1 up to CornerCount - 1, and the last pass has
                    ' GoRound = 0, which brings the walk back to corner 0 and closes the outline.
                    GoRound = IslandCounter Mod CornerCount
                    ' Each leg stops on reaching its corner or after 32000 steps.
                    For i = 1 To 32000
                        Xhold = IslandLoc(1, 0)
                        Yhold = IslandLoc(1, 1)

                        ' Outside the box the walk always steers toward the corner, which pulls it
                        ' back in.
                        If Xhold < X1 Or Xhold > X2 Or Yhold < Y1 Or Yhold > Y2 Then
                            Dirholder = 99
                        Else
                            Dirholder = rnd(0, 99)
                        End If

                        Select Case Dirholder
                            Case 0 To 39
                                ' Draws 0 to 39, 40 percent of steps, move at random: Mod 9 picks
                                ' one of eight directions, with 0 and 8 both giving the last one.
                                Select Case Dirholder Mod 9
                                    Case 1
                                        Xhold += 1
                                    Case 2
                                        Yhold += 1
                                    Case 3
                                        Xhold -= 1
                                    Case 4
                                        Yhold -= 1
                                    Case 5
                                        Xhold += 1
                                        Yhold += 1
                                    Case 6
                                        Xhold -= 1
                                        Yhold += 1
                                    Case 7
                                        Xhold += 1
                                        Yhold -= 1
                                    Case Else
                                        Xhold -= 1
                                        Yhold -= 1
                                End Select
                            Case Else
                                ' Moves along an axis only when it is not much smaller than the
                                ' other: with Xdiff 5 and Ydiff 2 only x moves, with Xdiff 3 and
                                ' Ydiff 2 both move.
                                Xdiff = CornerLoc(GoRound, 0) - Xhold
                                Ydiff = CornerLoc(GoRound, 1) - Yhold
                                If (Math.Abs(Xdiff * 2) >= Math.Abs(Ydiff)) Then
                                    If Xdiff > 0 Then
                                        Xhold += 1
                                    ElseIf Xdiff < 0 Then
                                        Xhold -= 1
                                    End If
                                End If
                                If (Math.Abs(Ydiff * 2) > Math.Abs(Xdiff)) Then
                                    If Ydiff > 0 Then
                                        Yhold += 1
                                    ElseIf Ydiff < 0 Then
                                        Yhold -= 1
                                    End If
                                End If
                        End Select

                        ' Clamping keeps random steps inside the grid before the cell is marked.
                        If Xhold < 0 Then
                            Xhold = 0
                        ElseIf Xhold > 127 Then
                            Xhold = 127
                        End If

                        If Yhold < 0 Then
                            Yhold = 0
                        ElseIf Yhold > 127 Then
                            Yhold = 127
                        End If

                        Land(Xhold, Yhold) = TempLandHeight

                        IslandLoc(1, 0) = Xhold
                        IslandLoc(1, 1) = Yhold
                        If CornerLoc(GoRound, 0) = Xhold And CornerLoc(GoRound, 1) = Yhold Then Exit For
                    Next
                Next
            Case 2 'Fullmap
                ' Marks the whole box, so Fillmap gives every cell in it the height.
                For Xhold = X1 To X2
                    For Yhold = Y1 To Y2
                        Land(Xhold, Yhold) = TempLandHeight
                    Next
                Next
            Case Else ' Only 3 types available
                'Trace out boundry of pseudo-circle
                i = 0
                ' The centre is drawn at least half a diameter inside the box, so the expected
                ' circle fits.
                CornerLoc(0, 0) = rnd(X1 + MaxIslandDiameter \ 2, X2 - MaxIslandDiameter \ 2)
                CornerLoc(0, 1) = rnd(Y1 + MaxIslandDiameter \ 2, Y2 - MaxIslandDiameter \ 2)

                Xhold = CornerLoc(0, 0)
                Yhold = CornerLoc(0, 1)
                Land(Xhold, Yhold) = TempLandHeight

                ' The walk starts one cell north of the marked centre with heading N.
                Direction = "N"
                Yhold = Yhold - 1
                Do
                    If (Yhold >= Y1) And (Yhold <= Y2) And (Xhold <= X2) And (Xhold >= X1) Then
                        ' Only half of the cells visited inside the box are marked, which makes
                        ' the edge ragged; meeting an already marked cell on such a draw ends the
                        ' outline.
                        If rnd(0, 1) = 0 Then
                            If Land(Xhold, Yhold) = TempLandHeight Then 'Island completed, but has a meandering boundry, with many turns
                                Exit Do
                            Else
                                Land(Xhold, Yhold) = TempLandHeight
                                i = i + 1
                            End If
                        End If
                    End If
                    ' Each heading first tries a clockwise turn onto an unmarked cell, then
                    ' straight on, then a counter-clockwise turn, and otherwise backs away over
                    ' marked cells. The walk therefore circles the marked area and grows it
                    ' outward.
                    Select Case Direction
                        Case "N"
                            ' Steps use Mod 128, so (x + 127) Mod 128 means x - 1 with 0 wrapping
                            ' to 127; the walker can cross the grid edges, but it marks cells only
                            ' inside the box.
                            If Land((Xhold + 1) Mod 128, Yhold) <> TempLandHeight Then
                                Direction = "E"
                                Xhold = (Xhold + 1) Mod 128
                            ElseIf Land(Xhold, (Yhold + 127) Mod 128) <> TempLandHeight Then
                                Direction = "N"
                                Yhold = (Yhold + 127) Mod 128
                            ElseIf Land((Xhold + 127) Mod 128, Yhold) <> TempLandHeight Then
                                Direction = "W"
                                Xhold = (Xhold + 127) Mod 128
                            Else
                                ' Backing away stops at the first unmarked cell or at row 126, so
                                ' the inner loop ends.
                                Do
                                    Direction = "S"
                                    Yhold = (Yhold + 1) Mod 128
                                Loop Until Land(Xhold, Yhold) <> TempLandHeight Or Yhold = 126
                            End If
                        Case "E"
                            If Land(Xhold, (Yhold + 1) Mod 128) <> TempLandHeight Then
                                Direction = "S"
                                Yhold = (Yhold + 1) Mod 128
                            ElseIf Land((Xhold + 1) Mod 128, Yhold) <> TempLandHeight Then
                                Direction = "E"
                                Xhold = (Xhold + 1) Mod 128
                            ElseIf Land(Xhold, (Yhold + 127) Mod 128) <> TempLandHeight Then
                                Direction = "N"
                                Yhold = (Yhold + 127) Mod 128

                            Else
                                Do
                                    Direction = "W"
                                    Xhold = (Xhold + 127) Mod 128
                                Loop Until Land(Xhold, Yhold) <> TempLandHeight Or Xhold = 1
                            End If
                        Case "S"
                            If Land((Xhold + 127) Mod 128, Yhold) <> TempLandHeight Then
                                Direction = "W"
                                Xhold = (Xhold + 127) Mod 128
                            ElseIf Land(Xhold, (Yhold + 1) Mod 128) <> TempLandHeight Then
                                Direction = "S"
                                Yhold = (Yhold + 1) Mod 128
                            ElseIf Land((Xhold + 1) Mod 128, Yhold) <> TempLandHeight Then
                                Direction = "E"
                                Xhold = (Xhold + 1) Mod 128
                            Else
                                Do
                                    Direction = "N"
                                    Yhold = (Yhold + 127) Mod 128
                                Loop Until Land(Xhold, Yhold) <> TempLandHeight Or Yhold = 1
                            End If
                        Case "W"
                            If Land(Xhold, (Yhold + 127) Mod 128) <> TempLandHeight Then
                                Direction = "N"
                                Yhold = (Yhold + 127) Mod 128
                            ElseIf Land((Xhold + 127) Mod 128, Yhold) <> TempLandHeight Then
                                Direction = "W"
                                Xhold = (Xhold + 127) Mod 128
                            ElseIf Land(Xhold, (Yhold + 1) Mod 128) <> TempLandHeight Then
                                Direction = "S"
                                Yhold = (Yhold + 1) Mod 128
                            Else
                                Do
                                    Direction = "E"
                                    Xhold = (Xhold + 1) Mod 128
                                Loop Until Land(Xhold, Yhold) <> TempLandHeight Or Xhold = 126
                            End If
                    End Select
                Loop While i <> MaxLandSpaces
        End Select
        ' Runs for every island type, and the progress bar advances once per island.
        Fillmap(LandHeight)
        UpdateProgress()
    End Sub
    ''' <summary>
    ''' A cell not yet marked becomes marked when marked cells lie in its row on both sides and in
    ''' its column above and below, anywhere out to the grid edge. Example: marks at x = 10 and 20
    ''' in row 15 and at y = 10 and 20 in column 15 fill (15, 15).
    ''' </summary>
    Private Sub Fillmap(Optional ByVal LandHeight As Integer = 15)
        Dim cacheA, cacheB, cacheC, cacheD As Boolean
        For X = 0 To 127
            For Y = 0 To 127
                If Land(X, Y) <> TempLandHeight Then
                    cacheA = False
                    cacheB = False
                    cacheC = False
                    cacheD = False

                    ' Cells marked earlier in this scan count for later cells, so the result
                    ' depends on the x-then-y order.
                    For i = 0 To X
                        If Land(i, Y) = TempLandHeight Then cacheA = True
                    Next

                    For i = 127 To X Step -1
                        If Land(i, Y) = TempLandHeight Then cacheB = True
                    Next

                    For i = 0 To Y
                        If Land(X, i) = TempLandHeight Then cacheC = True
                    Next

                    For i = 127 To Y Step -1
                        If Land(X, i) = TempLandHeight Then cacheD = True
                    Next

                    ' Existing land inside the outline is not marked, so it is taken in here and
                    ' gets the new height too.
                    If cacheA = True And cacheB = True And cacheC = True And cacheD = True Then Land(X, Y) = TempLandHeight
                End If
            Next
        Next
        ' Only now do marked cells get the real height, so the marker never remains.
        For X = 0 To 127
            For Y = 0 To 127
                If Land(X, Y) = TempLandHeight Then Land(X, Y) = LandHeight
            Next
        Next
    End Sub
    ''' <summary>
    ''' Each pass replaces every land cell with the whole-number mean of its eight neighbours, the
    ''' cell itself not included, wrapping at the edges. Cells of height 0 never change.
    ''' </summary>
    Private Sub Smoothmap(Optional ByVal Smoothing As Integer = 1)
        Dim SMOPResults(8) As Integer
        Dim X, Y, N, E, W, S, Count As Integer
        For Count = 1 To Smoothing
            For X = 0 To 127
                E = (X + 1) Mod 128
                W = (X + 127) Mod 128
                For Y = 0 To 127
                    S = (Y + 1) Mod 128
                    N = (Y + 127) Mod 128
                    ' Example: 15 with five neighbours at 15 and three at 0 gives 75 \ 8 = 9; a
                    ' land cell with no land around it becomes 0.
                    If Land(X, Y) <> 0 Then
                        SMOPResults(1) = Land(W, N)
                        SMOPResults(2) = Land(W, Y)
                        SMOPResults(3) = Land(W, S)
                        SMOPResults(4) = Land(E, N)
                        SMOPResults(5) = Land(E, Y)
                        SMOPResults(6) = Land(E, S)
                        SMOPResults(7) = Land(X, N)
                        SMOPResults(8) = Land(X, S)
                        ' Updates in place, so cells later in the scan average values already
                        ' smoothed in this pass.
                        Land(X, Y) = (SMOPResults(1) + SMOPResults(2) + SMOPResults(3) + SMOPResults(4) + SMOPResults(5) + SMOPResults(6) + SMOPResults(7) + SMOPResults(8)) \ 8
                    End If
                Next
            Next
        Next
        UpdateProgress()
    End Sub
    
    ''' <summary>
    ''' Tries to add wildmen on a given percentage of the land cells in the box; each attempt that
    ''' would land near a base is dropped, so fewer may appear.
    ''' </summary>
    Private Sub Wildies(ByVal Percentage As Single, Optional ByVal X1 As Integer = 0, Optional ByVal Y1 As Integer = 0, Optional ByVal X2 As Integer = 127, Optional ByVal Y2 As Integer = 127)
        Dim i, j As Integer
        Dim X, Y, Swap As Byte

        If X1 > 127 Then X1 = 127
        If X1 < 0 Then X1 = 0
        If Y1 > 127 Then Y1 = 127
        If Y1 < 0 Then Y1 = 0
        If X1 > X2 Then
            Swap = X2
            X2 = X1
            X1 = Swap
        End If
        If Y1 > Y2 Then
            Swap = Y2
            Y2 = Y1
            Y1 = Swap
        End If
        ' Counts nonzero cells in the inclusive box; the shared field is overwritten by every
        ' call.
        LandAmount = 0

        For X = X1 To X2
            For Y = Y1 To Y2
                If Land(X, Y) <> 0 Then
                    LandAmount += 1
                End If
            Next
        Next
        ' The loop runs (Percentage * LandAmount) \ 100 + 1 times: 3.25 percent of 1000 cells
        ' gives 32, so 33 attempts, and 0 percent still tries once.
        For i = 0 To (Percentage * LandAmount) \ 100
            ' Looks for land at most 32001 times; if none turns up, the last cell drawn is used
            ' anyway.
            For j = 0 To 32000
                X = rnd(X1, X2)
                Y = rnd(Y1, Y2)
                If Land(X, Y) <> 0 Then Exit For
            Next
            ' Range 3 keeps objects off the area around each base.
            If CheckSORRange(X, Y, 3) = True Then
                AddObject(X, Y, Chr(1) & Chr(1) & Chr(255) & StrDup(52, Chr(0)))
                Wildmen += 1
            End If
        Next

        UpdateProgress()
    End Sub
    ''' <summary>
    ''' Trees follows the scheme of Wildies and counts into NoofTrees.
    ''' </summary>
    Private Sub Trees(ByVal Percentage As Single, Optional ByVal X1 As Integer = 0, Optional ByVal Y1 As Integer = 0, Optional ByVal X2 As Integer = 127, Optional ByVal Y2 As Integer = 127)
        Dim i, j As Integer
        Dim X, Y, Swap As Byte

        If X1 > 127 Then X1 = 127
        If X1 < 0 Then X1 = 0
        If Y1 > 127 Then Y1 = 127
        If Y1 < 0 Then Y1 = 0
        If X1 > X2 Then
            Swap = X2
            X2 = X1
            X1 = Swap
        End If
        If Y1 > Y2 Then
            Swap = Y2
            Y2 = Y1
            Y1 = Swap
        End If
        LandAmount = 0
        For X = X1 To X2
            For Y = Y1 To Y2
                If Land(X, Y) <> 0 Then
                    LandAmount += 1
                End If
            Next
        Next
        For i = 0 To (Percentage * LandAmount) \ 100
            For j = 0 To 32000
                X = rnd(X1, X2)
                Y = rnd(Y1, Y2)
                If Land(X, Y) <> 0 Then Exit For
            Next
            If CheckSORRange(X, Y, 3) = True Then
                ' The first char of the record is drawn from 1 to 3, so trees vary.
                AddObject(X, Y, Chr(rnd(1, 3)) & Chr(5) & Chr(255) & StrDup(52, Chr(0)))
                NoofTrees += 1
            End If
        Next
        UpdateProgress()
    End Sub
    ''' <summary>
    ''' Returns False when any of the first Players bases lies in the window around (X, Y),
    ''' otherwise True.
    ''' </summary>
    Private Function CheckSORRange(ByVal X As Byte, ByVal Y As Byte, Optional ByVal Range As Byte = 3) As Boolean
        'Check if any object is placed too close to player bases
        Dim SORtribe, A, B As Integer
        CheckSORRange = True
        For SORtribe = 0 To Players - 1
            ' A runs from 0 to 2 * Range + 1, so the window covers X - Range to X + Range + 1, and
            ' the same in Y: with Range 3 and X = 20, x from 17 to 24.
            For A = 0 To (Range * 2 + 1)
                If (X + A - Range) = SOR(SORtribe, 0) Then
                    For B = 0 To (Range * 2 + 1)
                        If (Y + B - Range) = SOR(SORtribe, 1) Then
                            CheckSORRange = False
                            GoTo Exit_Sub
                        End If
                    Next
                End If
            Next
        Next
Exit_Sub:

    End Function
    ''' <summary>
    ''' Writes one 55-char record at the next slot and then puts the cell into it as doubled
    ''' coordinates.
    ''' </summary>
    Private Sub AddObject(ByVal X As Byte, ByVal Y As Byte, ByVal ObjectTemplate As String)
        Dim FlippedY As Byte
        If NoObjects = True Then Exit Sub
        FlippedY = 127 - Y
        ' Passes only once more than 2000 records exist; the record at hand is still written and
        ' later calls return early.
        If LastObjectOffset / 55 > 2000 Then
            strError = "More than 2000 objects generated! "
            isError = True
            NoObjects = True
        End If
        ' RecordObject is the 1-based index of the record being written: with LastObjectOffset 0
        ' it is 1, then 2 after 55.
        RecordObject = LastObjectOffset \ 55 + 1
        Mid(map, objstart + LastObjectOffset, 55) = ObjectTemplate
        ' Chars 5 and 7 get x * 2 and (127 - y) * 2, matching the flipped rows of the packed
        ' height data: (10, 20) gives Chr(20) and Chr(214).
        Mid(map, objstart + LastObjectOffset + 4, 1) = Chr(X * 2)
        Mid(map, objstart + LastObjectOffset + 6, 1) = Chr(FlippedY * 2)
        LastObjectOffset += 55

    End Sub
    ''' <summary>
    ''' Picks a base cell at random, trying up to 1000 times in the given bounds and then up to 1000
    ''' times within 5 to 123. The result goes back through SORX and SORY, or (0, 0) with an error
    ''' if nothing fits.
    ''' </summary>
    Private Sub FindSORSpot(ByRef SORX As Byte, ByRef SORY As Byte, Optional ByVal XLowBound As Integer = 10, Optional ByVal YLowbound As Integer = 10, Optional ByVal XHighBound As Integer = 117, Optional ByVal YHighBound As Integer = 117)
        Dim SORfind As Boolean
        Dim SORXX, SORYY, OffX, OffY As Byte
        Dim i, k As Integer
        Try
            For k = 1 To 2
                For i = 1 To 1000
                    SORfind = True
                    SORXX = rnd(XLowBound, XHighBound)
                    SORYY = rnd(YLowbound, YHighBound)
                    If Land(SORXX, SORYY) = 0 Then
                        SORfind = False
                    ElseIf SORXX < 3 Or SORXX > 123 Or SORYY < 3 Or SORYY > 123 Then
                        ' The square would reach off the grid, where there is no land.
                        SORfind = False
                    Else
                        For OffX = 0 To 7
                            For OffY = 0 To 7
                                ' Needs land on every cell of an 8 by 8 block from (x - 3, y - 3)
                                ' to (x + 4, y + 4); the 3 to 123 test above keeps that block on
                                ' the grid.
                                If Land((SORXX + OffX - 3), (SORYY + OffY - 3)) = 0 Then SORfind = False
                            Next
                        Next
                        ' Range 15 keeps bases apart; the tribe being placed was zeroed first, so
                        ' only other bases and any unset (0, 0) entries count.
                        If CheckSORRange(SORXX, SORYY, 15) = False Then
                            SORfind = False
                        End If
                    End If
                    If SORfind = True Then
                        Exit For
                    End If
                Next
                If SORfind = True Then Exit For
                ' The second round widens the bounds to 5 to 123 regardless of the script's box.
                XLowBound = 5
                XHighBound = 123
                YLowbound = 5
                YHighBound = 123
            Next
            If SORfind = False Then
                strError = "Insufficient land for SOR! "
                isError = True
                SORX = 0
                SORY = 0
                Exit Sub
            End If
            SORX = SORXX
            SORY = SORYY
        Catch ex As Exception
            ' Any exception, such as a value that does not fit in a Byte or a low bound more than
            ' one above the high bound, is reported like a failed search.
            strError = "Insufficient land for SOR! "
            isError = True
            SORX = 0
            SORY = 0
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Tribes outside 0 to 3 are skipped and only advance the progress bar.
    ''' </summary>
    Private Sub PlaceSOR(ByVal Tribe As Integer, ByVal StartWildies As Integer, Optional ByVal X1 As Integer = 0, Optional ByVal Y1 As Integer = 0, Optional ByVal X2 As Integer = 127, Optional ByVal Y2 As Integer = 127)
        Dim Tempholder, SORx, SORy As Byte

        If X1 > 127 Then X1 = 127
        If X1 < 0 Then X1 = 0
        If Y1 > 127 Then Y1 = 127
        If Y1 < 0 Then Y1 = 0
        If X1 > X2 Then
            Tempholder = X2
            X2 = X1
            X1 = Tempholder
        End If
        If Y1 > Y2 Then
            Tempholder = Y2
            Y2 = Y1
            Y1 = Tempholder
        End If


        If Tribe >= 0 And Tribe < 4 Then
            Me.SOR(Tribe, 0) = 0
            Me.SOR(Tribe, 1) = 0
            ' The SOR elements are passed by reference, so FindSORSpot writes the base position
            ' straight into them.
            FindSORSpot(Me.SOR(Tribe, 0), Me.SOR(Tribe, 1), X1, Y1, X2, Y2)
            ' The base record is added even when the search failed and gave (0, 0).
            AddObject(Me.SOR(Tribe, 0), Me.SOR(Tribe, 1), Chr(7) & Chr(1) & Chr(Tribe) & StrDup(52, Chr(0)))
            SORx = Me.SOR(Tribe, 0)
            SORy = Me.SOR(Tribe, 1)
            ' Starting wildmen are added only when the base is not on row or column 0.
            If SORx > 0 And SORy > 0 Then
                ' Wildmen come in pairs on the eight cells around the base: 2 gives the diagonal
                ' pair NW and SE, 4 adds NE and SW, 6 adds W and E, and 8 adds N and S. Odd counts
                ' round down, so 5 gives 4 and more than 8 still gives 8.
                If StartWildies >= 2 Then
                    AddObject(SORx - 1, SORy - 1, Chr(1) & Chr(1) & Chr(255) & StrDup(52, Chr(0)))
                    AddObject(SORx + 1, SORy + 1, Chr(1) & Chr(1) & Chr(255) & StrDup(52, Chr(0)))
                    Wildmen += 2
                End If
                If StartWildies >= 4 Then
                    AddObject(SORx + 1, SORy - 1, Chr(1) & Chr(1) & Chr(255) & StrDup(52, Chr(0)))
                    AddObject(SORx - 1, SORy + 1, Chr(1) & Chr(1) & Chr(255) & StrDup(52, Chr(0)))
                    Wildmen += 2
                End If
                If StartWildies >= 6 Then
                    AddObject(SORx - 1, SORy, Chr(1) & Chr(1) & Chr(255) & StrDup(52, Chr(0)))
                    AddObject(SORx + 1, SORy, Chr(1) & Chr(1) & Chr(255) & StrDup(52, Chr(0)))
                    Wildmen += 2
                End If
                If StartWildies >= 8 Then
                    AddObject(SORx, SORy - 1, Chr(1) & Chr(1) & Chr(255) & StrDup(52, Chr(0)))
                    AddObject(SORx, SORy + 1, Chr(1) & Chr(1) & Chr(255) & StrDup(52, Chr(0)))
                    Wildmen += 2
                End If
            End If
        End If

        UpdateProgress()
    End Sub
    ''' <summary>
    ''' Writes three records per head: the head object, the Discovery record that holds the spell,
    ''' then the Trigger record. Chars 14-15 of Trigger point at Discovery.
    ''' </summary>
    Private Sub Create_Head(Optional ByVal Headtype As Integer = 1, Optional ByVal SORRange As Integer = 25, Optional ByVal Occurences As Integer = 5, Optional ByVal Count As Integer = 5, Optional ByVal Time As Integer = 10, Optional ByVal Spell As Integer = 16, Optional ByVal X1 As Integer = 10, Optional ByVal Y1 As Integer = 10, Optional ByVal X2 As Integer = 117, Optional ByVal Y2 As Integer = 117)
        ' Tries up to 1000 cells in the box for land outside SORRange of the bases and writes the
        ' head's three records on the first that fits.
        Dim Trigger, Discovery As String
        Dim headplaced As Integer
        Dim X, Y As Byte
        Trigger = New String(Chr(0), 55)
        ' Script types 2 and 3 become 3 and 5 and force Count to 1; any other type becomes 0 and
        ' keeps Count.
        Select Case Headtype
            Case 2
                Headtype = 3
                Count = 1
            Case 3
                Headtype = 5
                Count = 1
            Case Else
                Headtype = 0
        End Select

        Mid(Trigger, 1, 1) = Chr(6)
        Mid(Trigger, 2, 1) = Chr(6)
        Mid(Trigger, 8, 1) = Chr(Headtype)
        Mid(Trigger, 9, 1) = Chr(1)
        Mid(Trigger, 11, 1) = Chr(Occurences)
        Mid(Trigger, 12, 1) = Chr(Count)
        ' Time is multiplied by 3 and stored little-endian in chars 34 and 35: 10 gives Chr(30)
        ' and Chr(0). The product must fit a Short, or CShort throws.
        Mid(Trigger, 34, 2) = MKI(CShort(Time * 3))
        Mid(Trigger, 38, 1) = Chr(1)
        Discovery = New String(Chr(0), 55)
        Mid(Discovery, 1, 1) = Chr(2)
        Mid(Discovery, 2, 1) = Chr(6)
        Mid(Discovery, 3, 1) = Chr(255)
        Mid(Discovery, 8, 1) = Chr(11)
        Mid(Discovery, 9, 1) = Chr(Spell)
        Mid(Discovery, 10, 1) = Chr(3)
        Mid(Discovery, 11, 1) = Chr(1)
        For headplaced = 1 To 1000
            X = rnd(X1, X2)
            Y = rnd(Y1, Y2)
            If Land(X, Y) = 0 Then GoTo Tryagain
            If CheckSORRange(X, Y, SORRange) = False Then GoTo Tryagain
            ' All three records share the cell; char 9 of the head record is drawn from 0 to 7.
            AddObject(X, Y, Chr(9) & Chr(5) & Chr(255) & StrDup(5, Chr(0)) & Chr(rnd(0, 7)) & StrDup(46, Chr(0)))
            AddObject(X, Y, Discovery)
            ' This must follow AddObject(Discovery), so that RecordObject is the index of the
            ' spell record.
            Mid(Trigger, 14, 2) = MKI(CShort(RecordObject))
            ' Example: with 10 records already written, the head is 11 and Discovery 12, so
            ' Trigger holds Chr(12) and Chr(0) and becomes record 13.
            AddObject(X, Y, Trigger)
            Exit For
Tryagain:
        Next
        ' The loop variable is 1001 only when all 1000 tries ran without Exit For.
        If headplaced = 1001 Then
            strError = "Insufficient land for Stonehead! "
            isError = True
        Else
            NoofHeads += 1
        End If
        UpdateProgress()
    End Sub
    ''' <summary>
    ''' Fills set positions of the header that GenerateMap cleared; every other char stays 0.
    ''' </summary>
    Private Sub Createheader(ByVal Landscape As Integer, ByVal Treestyle As Integer, ByVal Spells As Integer, ByVal Huts As Integer, ByVal GodMode As Boolean)
        ' MKI writes four little-endian chars: 300 Spells gives Chr(44), Chr(1), Chr(0), Chr(0).
        Mid(header, 1, 4) = MKI(Spells)
        Mid(header, 5, 4) = MKI(Huts)
        Mid(header, 89, 1) = Chr(Players)

        Mid(header, 90, 1) = Chr(130)
        Mid(header, 91, 1) = Chr(130)
        Mid(header, 92, 1) = Chr(130)
        Mid(header, 93, 1) = Chr(1)
        Mid(header, 94, 1) = Chr(2)
        Mid(header, 95, 1) = Chr(4)
        Mid(header, 96, 1) = Chr(8)
        ' Mod 256 keeps each value within one char.
        Mid(header, 97, 1) = Chr(Landscape Mod 256)
        Mid(header, 98, 1) = Chr(Treestyle Mod 256)
        ' GodMode True writes 2, otherwise 0.
        If GodMode = True Then
            Mid(header, 99, 1) = Chr(2)
        Else
            Mid(header, 99, 1) = Chr(0)
        End If
    End Sub
    ''' <summary>
    ''' Counts land, labels connected land cells across wrapping edges and eight-way contact, sizes
    ''' the islands, sorts them and appends a summary to StatsText. It appends, so GenerateMap
    ''' clears StatsText before the run.
    ''' </summary>
    Public Function CalcStats() As MapStats
        Dim maxland As Integer
        Dim Neighbours(8) As Integer
        Dim FinishedCheck As Boolean
        Dim i, j, K, G, X, Y As Integer

        For i = 0 To 17000
            Islands(i, 0) = 0
            Islands(i, 1) = 0
        Next
        IslandCount = 0
        maxland = 0
        Landmass = 0
        ' Every land cell first gets its own label from 1 upward in row order, and the height
        ' maximum is found on the way.
        For j = 0 To 127
            For i = 0 To 127
                If Land(i, j) > 0 Then
                    Landmass += 1
                    IslandCount += 1
                    LandChecked(i, j) = IslandCount
                Else
                    LandChecked(i, j) = 0
                End If
                If Land(i, j) > maxland Then maxland = Land(i, j)
            Next
        Next
        Dim S, N, E, W As Integer
        ' For each land cell, the smallest nonzero label among the cell and its eight neighbours
        ' is found, and every cell in the grid holding one of the neighbours' labels is relabelled
        ' to it. Each land cell costs a full grid scan, so this is the slow part.
        For K = 0 To 127

            S = (K + 1) Mod 128
            N = (K + 127) Mod 128
            ' One step per row, matching the 128 steps GenerateMap reserves for statistics.
            UpdateProgress(1)
            For G = 0 To 127
                E = (G + 1) Mod 128
                W = (G + 127) Mod 128
                If Land(G, K) > 0 Then
                    Neighbours(1) = LandChecked(E, K)
                    Neighbours(2) = LandChecked(W, K)
                    Neighbours(3) = LandChecked(G, N)
                    Neighbours(4) = LandChecked(G, S)
                    Neighbours(5) = LandChecked(W, N)
                    Neighbours(6) = LandChecked(W, S)
                    Neighbours(7) = LandChecked(E, N)
                    Neighbours(8) = LandChecked(E, S)
                    IslandCount = LandChecked(G, K)
                    For J = 1 To 8
                        If Neighbours(J) <> 0 Then
                            If Neighbours(J) < IslandCount Then IslandCount = Neighbours(J)
                        End If
                    Next
                    For Y = 0 To 127
                        For X = 0 To 127
                            If LandChecked(X, Y) <> 0 And LandChecked(X, Y) <> IslandCount Then
                                For J = 1 To 8
                                    If LandChecked(X, Y) = Neighbours(J) Then
                                        LandChecked(X, Y) = IslandCount
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If
            Next
        Next
        IslandCount = 0


        ' Gathers distinct labels with their cell counts in rows 1 onward; the search starts at
        ' row 0, whose label 0 never matches a land cell.
        For K = 0 To 127
            For G = 0 To 127
                If LandChecked(G, K) > 0 Then
                    For J = 0 To IslandCount
                        If Islands(J, 0) = LandChecked(G, K) Then
                            Islands(J, 1) += 1
                            GoTo SkipNewIsland
                        End If
                    Next
                    IslandCount += 1
                    Islands(IslandCount, 0) = LandChecked(G, K)
                    Islands(IslandCount, 1) += 1
SkipNewIsland:
                End If
            Next
        Next

        ' Bubble sort by cell count, largest first, using row 0 as the swap slot; it repeats until
        ' a pass makes no swap.
        Do
            FinishedCheck = True
            For i = 2 To IslandCount
                If Islands(i, 1) > Islands(i - 1, 1) Then
                    FinishedCheck = False
                    Islands(0, 0) = Islands(i, 0)
                    Islands(i, 0) = Islands(i - 1, 0)
                    Islands(i - 1, 0) = Islands(0, 0)
                    Islands(0, 1) = Islands(i, 1)
                    Islands(i, 1) = Islands(i - 1, 1)
                    Islands(i - 1, 1) = Islands(0, 1)
                End If
            Next
        Loop While FinishedCheck = False


        ' The percentage is whole-number: 4096 land cells of 16384 gives 25%.
        StatsText &= "Land : " & Landmass & " (" & (Landmass * 100) \ (128 * 128) & "%)" & vbNewLine
        StatsText &= "Islands : " & IslandCount & vbNewLine
        ' Always prints four entries; islands that do not exist show 0.
        For i = 1 To 4
            StatsText &= "Island " & i & " : " & Islands(i, 1) & vbNewLine
        Next
        StatsText &= "Highest Land : " & maxland & vbNewLine
        StatsText &= "Wildies : " & Wildmen & vbNewLine
        StatsText &= "Trees : " & NoofTrees & vbNewLine
        StatsText &= "Heads : " & NoofHeads & vbNewLine
        StatsText &= "Players : " & Players & vbNewLine
        Return New MapStats(StatsText)
    End Function
    ''' <summary>
    ''' Moves the bar only while the new value stays below Maximum, so it stops one short: with
    ''' Maximum 10 and Value 9, a step of 1 does nothing.
    ''' </summary>
    Public Sub UpdateProgress(Optional ByVal Increment As Integer = 1)
        If HasProgress = True Then
            If Progress.Maximum > Progress.Value + Increment Then
                Progress.Value += Increment
            End If
        End If
    End Sub
    ''' <summary>
    ''' Appends a line, moves the caret to the end and scrolls there; Refresh redraws at once so the
    ''' log shows during the long run, which keeps the UI thread busy.
    ''' </summary>
    Public Sub txtProgress(ByVal Text As String)
        Statistics.Text &= Text & vbNewLine
        Statistics.Select(Statistics.TextLength, 0)
        Statistics.ScrollToCaret()
        Statistics.Refresh()
    End Sub
    ''' <summary>
    ''' Returns only the last message, since each failure overwrites the one before.
    ''' </summary>
    Public Function GetError() As String
        Return strError
    End Function
    ''' <summary>
    ''' Inclusive at both ends because Random.Next excludes its upper bound: rnd(1, 3) gives 1, 2 or
    ''' 3, and rnd(4, 4) gives 4. Random.Next throws when the low bound is more than one above the
    ''' high bound; rnd(5, 4) returns 5. No return type is declared, so the Object result is
    ''' converted where it is assigned.
    ''' </summary>
    Public Function rnd(ByVal LowBound As Integer, ByVal HighBound As Integer)
        Return rand.Next(LowBound, HighBound + 1)
    End Function

    ''' <summary>
    ''' Gives two chars in BitConverter's byte order, low byte first on little-endian hosts: 30
    ''' gives Chr(30) and Chr(0), and -1 gives Chr(255) twice.
    ''' </summary>
    Public Function MKI(ByVal value As Short) As String
        Dim b() As Byte = BitConverter.GetBytes(value)
        Return Chr(b(0)) & Chr(b(1))
    End Function
    ''' <summary>
    ''' The Integer overload gives four chars in the same order, as used for Spells and Huts in the
    ''' header.
    ''' </summary>
    Public Function MKI(ByVal value As Integer) As String
        Dim b() As Byte = BitConverter.GetBytes(value)
        Return Chr(b(0)) & Chr(b(1)) & Chr(b(2)) & Chr(b(3))
    End Function
End Class
End Namespace
