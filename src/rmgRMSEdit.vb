' Converts between random map script text and a binary table of 100 commands. The loader overloads
' read the binary file into a RandomMapScript, and RMStoText renders it as text. CompileRMS goes
' the other way: it splits the text into lines and hands each command line to Parseline, which
' leaves its values in the shared Parm and Noparms fields for CompileRMS to copy into a new table.
' Errors from both routines build up in ScriptErr and ScriptError, which CompileRMS resets on
' entry. InitVars must fill CommandParNo before CompileRMS or RMStoText runs, since both read each
' command's highest parameter index from it.
Imports RMSEdit.RMS

Namespace RMSEdit
Module rmgRMSEdit

    ''' <summary>
    ''' Replaced only when CompileRMS finishes with no errors, so it keeps the last table that
    ''' passed every check.
    ''' </summary>
    Public CompiledRMS As New RandomMapScript

    ''' <summary>
    ''' Parseline sets this to the number of separators it sees, which equals the parameter count
    ''' because Parseline appends a trailing comma.
    ''' </summary>
    Private Noparms As Integer  'no of parameters

    ''' <summary>
    ''' Row 0 is never filled. Rows 1 to 15 hold the parameters in order, and for a plain value both
    ''' columns hold the same string.
    ''' </summary>
    Private Parm(15, 1) As String 'string containing each parameter. parm(x,0) = min value, parm(x,1) = max value

    ''' <summary>
    ''' Set by any error in CompileRMS or Parseline. CompileRMS decides success from this flag
    ''' alone.
    ''' </summary>
    Private ScriptErr As Boolean

    ''' <summary>
    ''' Each message starts with a line break; CompileRMS strips the first one before returning the
    ''' text.
    ''' </summary>
    Private ScriptError As String

    ''' <summary>
    ''' The open main window, late-bound: it is MainForm, whose lblError is its compile status label.
    ''' </summary>
    Private ReadOnly Property frmMain() As Object
        Get
            ' OpenForms finds the form by name, so this is Nothing when no form named MainForm is
            ' open.
            Return Application.OpenForms("MainForm")
        End Get
    End Property

    ''' <summary>
    ''' Reads into a new table and assigns Script only when the read succeeds, so on failure Script
    ''' keeps its old value.
    ''' </summary>
    Public Function DecompileRMS(ByVal Filename As String, ByRef Script As String) As Boolean
        Dim rms As New RandomMapScript
        If DecompileRMS(Filename, rms) Then
            Script = RMStoText(rms)
            Return True
        End If
        Return False
    End Function

    ' Name: Function DecompileRMS
    ' Parameters: Filename of RMS file to load:string
    ' Returns: True or False depending on whether the file was retrieved.
    ' Purpose: Load a random map script

    Public Function DecompileRMS(ByVal Filename As String, ByRef rms As RandomMapScript) As Boolean

        Dim a, b As Integer
        Dim ErrText As String = ""

        Try
            ' Each command record is 1 type byte plus 15 from and 15 to shorts, which is 61 bytes,
            ' so 100 commands take 6100 bytes. Index 15 of each array is never read and stays 0.
            ' File number 1 is hard-coded, and the Finally closes it even when opening fails.
            FileOpen(1, Filename, OpenMode.Binary)

            For a = 0 To 99 'for 100 commands
                '1. Get commandtype for 100 commands
                FileGet(1, rms.Commands(a).CommandType)
                For b = 0 To 14 'get 15 from parms 
                    FileGet(1, rms.Commands(a).FromParameters(b))
                Next b
                For b = 0 To 14 'get 15 to parms
                    FileGet(1, rms.Commands(a).ToParameters(b))
                Next b
            Next a

            Return True

        Catch ex As Exception
            ' The error is shown to the user here, so the caller only sees False.
            MsgBox("Error loading! " & ex.Message, MsgBoxStyle.Critical)
            Return False
        Finally
            FileClose(1)
        End Try

    End Function

    ' Name: Function RMStoText
    ' Parameters: rms:RandomMapScript
    ' Returns: script text:string
    ' Purpose: Decompile RMS into text format

    Private Function RMStoText(ByVal rms As RandomMapScript) As String

        Dim a, b As Integer

        ' The header lines start with //, so CompileRMS skips them when the text is read back.
        Dim txt As String = DecompiledComment

        For a = 0 To 99 'for 100 commands

            Dim printcom As Boolean = False

            ' Types outside 1 to 11, such as 0 in unused slots, produce no line at all.
            If rms.Commands(a).CommandType >= 1 And rms.Commands(a).CommandType <= 11 Then
                Select Case rms.Commands(a).CommandType
                    Case 1 : txt = txt & "Island"
                    Case 2 : txt = txt & "RSGen"
                    Case 3 : txt = txt & "Smooth"
                    Case 4 : txt = txt & "Wildies"
                    Case 5 : txt = txt & "Trees"
                    Case 6 : txt = txt & "Head"
                    Case 7 : txt = txt & "Object"
                    Case 8 : txt = txt & "Landscape"
                    Case 9 : txt = txt & "Spells"
                    Case 10 : txt = txt & "Huts"
                    Case 11 : txt = txt & "God"
                End Select
                txt = txt & ":"
                printcom = True
            End If

            If printcom Then

                ' CommandParNo holds the highest index, not the count, so Island with 7 prints
                ' eight parameters, indices 0 to 7.
                For b = 0 To CommandParNo(rms.Commands(a).CommandType)

                    ' Equal from and to values mean a single value. For God, 0 prints OFF and any
                    ' other value prints ON, and Parseline turns these back into 0 and 1.
                    If rms.Commands(a).FromParameters(b) = rms.Commands(a).ToParameters(b) Then
                        If rms.Commands(a).CommandType = 11 Then
                            If rms.Commands(a).FromParameters(b) = 0 Then
                                txt = txt & "OFF"
                            Else
                                txt = txt & "ON"
                            End If
                        Else
                            txt = txt & CInt(rms.Commands(a).FromParameters(b))
                        End If
                    Else
                        ' A range prints as RND(from-to), so from 3 and to 8 give RND(3-8), the
                        ' form Parseline accepts.
                        If rms.Commands(a).CommandType <> 9 And rms.Commands(a).CommandType <> 10 Then
                            txt = txt & "RND(" & CInt(rms.Commands(a).FromParameters(b)) & "-" & CInt(rms.Commands(a).ToParameters(b)) & ")"
                        Else
                            ' Spells and Huts keep one 32-bit value split over FromParameters 0
                            ' (low half) and 1 (high half), as CompileRMS stores it. For example,
                            ' 70000 is stored as 4464 and 1. On a little-endian machine, LowBytes
                            ' are 112,17 and HighBytes are 1,0, and BytesToInt(0,1,17,112)
                            ' rebuilds 70000.
                            Dim LowBytes, HighBytes As Byte()

                            LowBytes = BitConverter.GetBytes(rms.Commands(a).FromParameters(0))
                            HighBytes = BitConverter.GetBytes(rms.Commands(a).FromParameters(1))

                            txt = txt & BytesToInt(HighBytes(1), HighBytes(0), LowBytes(1), LowBytes(0))
                        End If

                    End If
                    ' Commas go between parameters only, never after the last one.
                    If b < CommandParNo(rms.Commands(a).CommandType) Then txt = txt & ","
                Next b
                txt = txt & vbNewLine
            End If
        Next a

        Return txt
    End Function

    ''' <summary>
    ''' Treats Byte1 as the most significant byte and Byte4 as the least. The array is filled in
    ''' reverse because BitConverter.ToInt32 reads in the machine's byte order, which is
    ''' little-endian on common hardware.
    ''' </summary>
    Public Function BytesToInt(ByVal Byte1 As Byte, ByVal Byte2 As Byte, ByVal Byte3 As Byte, ByVal Byte4 As Byte) As Integer
        On Error Resume Next

        Dim inArr(3) As Byte

        inArr(0) = Byte4
        inArr(1) = Byte3
        inArr(2) = Byte2
        inArr(3) = Byte1

        Return BitConverter.ToInt32(inArr, 0)

    End Function

    ' Name: Function CompileRMS
    ' Parameters: script text:string
    ' Returns: Boolean depending on whether compiled successfully or not.
    '          Errors:string - the compile errors encountered
    ' Purpose: Compile a random map script

    Public Function CompileRMS(ByVal Script As String, ByRef Errors As String) As Boolean

        Dim b, c, d, scriptline As Integer
        Dim xt As String
        Dim Insub As Boolean
        Dim tmpRms As RandomMapScript

        ' Parseline only appends to ScriptError, so without this reset, messages from a previous
        ' call would remain.
        ScriptErr = False
        ScriptError = Nothing
        Errors = "Compiling..."

        Try
            tmpRms = New RandomMapScript

            ' CR and LF both become Chr(0), and each pair of them becomes one newline. So "a", CR,
            ' LF, "b" becomes "a", newline, "b", while a lone CR or LF stays inside its line as
            ' Chr(0).
            Script = Script.Replace(Chr(10), Chr(0))
            Script = Script.Replace(Chr(13), Chr(0))
            Script = Script.Replace(Chr(0) & Chr(0), vbNewLine)
            ' Lowercasing and removing all spaces lets two-letter prefixes match and turns "RND( 1
            ' - 5 )" into rnd(1-5).
            Script = Script.ToLower
            Script = Script.Replace(" ", "")
            ' The extra newline ends the last line. The empty piece that Split then yields is
            ' skipped by the Length test.
            Script = Script & vbNewLine
            Dim file() As String

            file = Split(Script, vbNewLine)

            For scriptline = 0 To file.Length - 1

                Insub = False
                b = 0
                xt = file(scriptline)
                If xt.Length > 0 Then
                    ' Only the first two characters choose the command, so any line starting with
                    ' "is" counts as Island. A one-character line makes Substring throw, which the
                    ' Catch reports as an unknown error on that line, ending the loop.
                    Select Case xt.Substring(0, 2)
                        ' Comment lines and lines starting ve, au, de, pl or st are accepted but
                        ' store nothing, because Insub stays False.
                        Case "//"
                            'a comment
                        Case "ve"
                            'a variable

                        Case "au"

                        Case "de"
                            'description

                        Case "pl"
                            'player number

                        Case "st"

                        ' b becomes the stored command type, and RMStoText maps these same numbers
                        ' back to names.
                        Case "is"
                            'island
                            Parseline(xt, scriptline)
                            b = 1
                            Insub = True
                        Case "rs"
                            'rsgen
                            Parseline(xt, scriptline)
                            b = 2
                            Insub = True

                        Case "sm"
                            'smooth
                            Parseline(xt, scriptline)
                            b = 3
                            Insub = True

                        Case "wi"
                            'wildies
                            Parseline(xt, scriptline)
                            b = 4
                            Insub = True

                        Case "tr"
                            'trees
                            Parseline(xt, scriptline)
                            b = 5
                            Insub = True

                        Case "he"
                            'head
                            Parseline(xt, scriptline)
                            b = 6
                            Insub = True

                        Case "ob"
                            'object
                            Parseline(xt, scriptline)
                            b = 7
                            Insub = True

                        Case "la"
                            'landscape
                            Parseline(xt, scriptline)
                            b = 8
                            Insub = True

                        Case "sp"
                            'spells

                            Parseline(xt, scriptline)
                            b = 9
                            Insub = True
                        Case "hu"
                            'huts
                            Parseline(xt, scriptline)
                            b = 10
                            Insub = True
                        Case "go"
                            'gods
                            Parseline(xt, scriptline)
                            b = 11
                            Insub = True

                        ' The error is recorded and the loop continues, so every unknown line is
                        ' reported in one pass.
                        Case Else
                            'throw an error
                            ScriptErr = True
                            ScriptError = ScriptError & vbNewLine & "Line: " & scriptline + 1 & " Unknown command"

                    End Select
                End If
                'store the command in tmprms

                If Insub Then

                    ' For example, Island's CommandParNo is 7, so "island:1,2,3,4,5,6,7,8" gives
                    ' Noparms 8 and passes. An early exit from Parseline leaves Noparms at 0, so
                    ' it also triggers this message.
                    If Noparms - 1 <> CommandParNo(b) Then
                        ScriptError = ScriptError & vbNewLine & "Line: " & scriptline + 1 & " Wrong number of parameters! "
                        ScriptErr = True
                    End If

                    ' c counts stored commands from 0, so the 101st command line ends the loop.
                    If c > 99 Then
                        ScriptErr = True
                        ScriptError = ScriptError & vbNewLine & "Line: " & scriptline + 1 & " Too many commands! Maximum is 100"
                        Exit For
                    End If

                    ' Commands are packed from slot 0 in script order, whatever lines they came
                    ' from.
                    tmpRms.Commands(c).CommandType = CByte(b)

                    ' The single value becomes a 32-bit integer split into two shorts, with its
                    ' low 16 bits in FromParameters(0) and its high bits in FromParameters(1) on a
                    ' little-endian machine. ToParameters stay 0, so 70000 is stored as 4464 and
                    ' 1.
                    If b = 9 Or b = 10 Then

                        Dim y() As Byte
                        y = BitConverter.GetBytes(CInt(Parm(1, 0)))

                        tmpRms.Commands(c).FromParameters(0) = BitConverter.ToInt16(y, 0)
                        tmpRms.Commands(c).FromParameters(1) = BitConverter.ToInt16(y, 2)

                    Else
                        ' Copies all 15 rows into indices 0 to 14 and stores unused rows as 0.
                        ' CShort throws on values outside -32768 to 32767, which the Catch
                        ' reports.
                        For d = 1 To UBound(Parm)
                            If Parm(d, 0) = "" Then Parm(d, 0) = CStr(0)
                            If Parm(d, 1) = "" Then Parm(d, 1) = CStr(0)
                            tmpRms.Commands(c).FromParameters(d - 1) = CShort(Parm(d, 0))
                            tmpRms.Commands(c).ToParameters(d - 1) = CShort(Parm(d, 1))
                        Next d
                    End If
                    c = c + 1
                End If
            Next scriptline

            ' If the script had errors, the new table is dropped and the previous CompiledRMS
            ' stays in place.
            If Not ScriptErr Then
                CompiledRMS = tmpRms
            End If

        Catch ex As Exception
            ' Only an exception with no earlier error adds "Unknown error", so an error is never
            ' reported twice.
            If Not ScriptErr Then
                ScriptErr = True
                ScriptError = ScriptError & vbNewLine & "Line: " & scriptline + 1 & " Unknown error"
            End If
        Finally

            If ScriptErr Then
                ' Removes the leading two-character line break. Setting the result here covers
                ' both the normal path and the exception path.
                Errors = ScriptError.Remove(0, 2)
                CompileRMS = False
            Else
                Errors = "Compiled Successfully!"
                CompileRMS = True
            End If

        End Try
    End Function

    ''' <summary>
    ''' Splits one lowercased command line with no spaces into Parm rows and counts them in Noparms.
    ''' Problems are appended as messages and do not stop CompileRMS.
    ''' </summary>
    Private Sub Parseline(ByVal CLine As String, ByVal Line As Integer)
        ' :::::Used by compile function! 

        Dim i, j, k, start As Integer
        Dim RndError As Boolean

        ' The appended comma ends the last parameter, so the loop below collects it like the
        ' others.
        CLine = CLine & ","

        'reset vars
        For i = 1 To UBound(Parm)
            Parm(i, 0) = ""
            Parm(i, 1) = ""
        Next i

        start = 1
        Noparms = 0

        ' Noparms is already 0 here, so exiting early also makes CompileRMS report a wrong
        ' parameter count.
        If InStr(CLine, ":") = 0 Then
            ScriptError = ScriptError & vbNewLine & "Line: " & Line + 1 & " Colon cannot be found!"
            ScriptErr = True
            Exit Sub
        End If

        ' Because of the appended comma the first test always passes. And binds tighter than Or,
        ' so the line is rejected when a comma, or a dot that is present, comes before the colon,
        ' as in "island,1:2".
        If (InStr(CLine, ",") > 0 Or InStr(CLine, ".") > 0) AndAlso (InStr(CLine, ",") < InStr(CLine, ":") Or InStr(CLine, ".") < InStr(CLine, ":") And InStr(CLine, ".") > 0) Then
            ScriptError = ScriptError & vbNewLine & "Line: " & Line + 1 & " comma or dot before colon."
            ScriptErr = True
            Exit Sub
        End If

        For i = 1 To Len(CLine)
            RndError = False
            ' Comma and dot both separate parameters, so "1.2" and "1,2" give the same two values.
            If Mid(CLine, i, 1) = "," Or Mid(CLine, i, 1) = "." Then

                Noparms = Noparms + 1

                ' After this error, the next line indexes past row 15 and throws, and CompileRMS
                ' catches that without adding another message.
                If Noparms > UBound(Parm) Then
                    ScriptError = ScriptError & vbNewLine & "Line: " & Line + 1 & " Too many parameters! "
                    ScriptErr = True
                End If

                'retrieve a parm
                Parm(Noparms, 0) = Mid(CLine, start, i - start)
                ' InStr is 1-based, so removing that many characters drops both the name and the
                ' colon: "island:5" becomes "5".
                If InStr(Parm(Noparms, 0), ":") > 0 Then
                    Parm(Noparms, 0) = Parm(Noparms, 0).Remove(0, InStr(Parm(Noparms, 0), ":"))
                End If
                'retrieve value from RND(x-y)
                If Parm(Noparms, 0).StartsWith("rnd") Then
                    ' Rejects "rnd" with no bracket and a negative first bound such as
                    ' "rnd(-3-5)".
                    If Not (Parm(Noparms, 0).StartsWith("rnd(")) Or Parm(Noparms, 0).StartsWith("rnd(-") Then
                        ScriptError = ScriptError & vbNewLine & "Line: " & Line + 1 & " Error in Rnd. Format is RND(1-100)! "
                        ScriptErr = True
                        RndError = True
                    Else
                        Parm(Noparms, 0) = Replace(Parm(Noparms, 0), ")", "")
                        j = InStr(1, Parm(Noparms, 0), "-")

                        If j <= 1 Then
                            ScriptError = ScriptError & vbNewLine & "Line: " & Line + 1 & " Error in Rnd. Format is RND(1-100)! "
                            ScriptErr = True
                            RndError = True
                        Else
                            ' For example, "rnd(10-20)" becomes "rnd(10-20" and j is 7. The
                            ' maximum is then "20", and taking 2 characters from position 5 gives
                            ' the minimum "10".
                            Parm(Noparms, 1) = Mid(Parm(Noparms, 0), j + 1)
                            Parm(Noparms, 0) = Mid(Parm(Noparms, 0), 5, j - 5)

                            ' Equal bounds are rejected as well, so rnd(5-5) fails and a single
                            ' value is written without RND.
                            If CInt(Parm(Noparms, 1)) <= CInt(Parm(Noparms, 0)) And RndError = False Then
                                ScriptError = ScriptError & vbNewLine & "Line: " & Line + 1 & " Error in Rnd. Second value must be larger than the first value! "
                                ScriptErr = True
                                RndError = True
                            End If
                        End If
                    End If
                Else
                    ' A plain value is both the minimum and the maximum, so it is stored as equal
                    ' from and to values and RMStoText prints it as one number.
                    Parm(Noparms, 1) = Parm(Noparms, 0)
                End If

                ' "on" and "off" become 1 and 0 so that God parameters pass the numeric check
                ' below.
                Parm(Noparms, 0) = Replace(Parm(Noparms, 0), "off", "0")
                Parm(Noparms, 1) = Replace(Parm(Noparms, 1), "off", "0")
                Parm(Noparms, 0) = Replace(Parm(Noparms, 0), "on", "1")
                Parm(Noparms, 1) = Replace(Parm(Noparms, 1), "on", "1")

                'check that there are no non-numeric characters in the string
                For k = 0 To 1
                    ' Each character must be a digit or a dash. RndError limits each parameter to
                    ' one message.
                    For j = 1 To Len(Parm(Noparms, k))
                        If Not IsNumeric(Mid(Parm(Noparms, k), j, 1)) Then
                            If (Mid(Parm(Noparms, k), j, 1) = "-") Then
                            Else
                                If Not RndError Then
                                    ScriptError = ScriptError & vbNewLine & "Line: " & Line + 1 & " Non-numeric characters on line"
                                    ScriptErr = True
                                    RndError = True
                                End If
                            End If
                        End If
                    Next j
                Next k

                'end check for characters
                Parm(Noparms, 0) = Replace(Parm(Noparms, 0), "#", "")
                Parm(Noparms, 0) = Replace(Parm(Noparms, 0), ":", "")
                Parm(Noparms, 1) = Replace(Parm(Noparms, 1), "#", "")
                Parm(Noparms, 1) = Replace(Parm(Noparms, 1), ":", "")
                ' The next parameter begins just after this separator.
                start = i + 1
            End If
        Next i
    End Sub

    ' Name: Sub SaveRMS
    ' Parameters: Filename to save to:string, script text:string
    ' Returns: Nil
    ' Purpose: Saves the random map script

    Public Sub SaveRMS(ByVal Filename As String, ByVal Script As String)
        If Filename.EndsWith(".rms") And False Then
            'only try to save compiled if the file is .rms rather than .txt
            If CompileRMS(Script, frmMain.lblError.Text) Then
                Try
                    frmMain.lblError.Text = "Saving script..."

                    FileOpen(1, Filename, OpenMode.Binary)
                    Dim a, b As Integer
                    For a = 0 To 99 'for 100 commands
                        FilePut(1, CompiledRMS.Commands(a).CommandType)
                        For b = 0 To 14 'put 15 from parms 
                            FilePut(1, CompiledRMS.Commands(a).FromParameters(b))
                        Next b
                        For b = 0 To 14 'put 15 to parms
                            FilePut(1, CompiledRMS.Commands(a).ToParameters(b))
                        Next b
                    Next a

                    frmMain.lblError.Text = "Compiled and Saved Successfully!"
                    MsgBox("Script compiled and saved successfully!", MsgBoxStyle.Information)

                Catch ex As Exception
                    MsgBox("Error saving! " & ex.Message, MsgBoxStyle.Critical)
                    frmMain.lblError.Text = "Save Error!"
                Finally
                    FileClose(1)
                End Try
            Else
                MsgBox("Compile errors in script!", MsgBoxStyle.Exclamation)
            End If
        Else
            ' Output mode creates or replaces the file, and Print writes the script text as given.
            FileOpen(1, Filename, OpenMode.Output)
            Print(1, Script)
            FileClose(1)
        End If
    End Sub

End Module
End Namespace
