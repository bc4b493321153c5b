Namespace RMSEdit
Module rmgConsts

    ''' <summary>
    ''' Indexed by command type 1 to 11. Each value is the highest parameter index, so a command
    ''' takes one more parameter than stored; Island takes 8.
    ''' </summary>
    Public CommandParNo(11) As Integer

    Public Const Admin As Integer = 0


    Public Const objstart As Integer = 81988

    Public Const NewComment As String = "//----Island Commands----" & vbNewLine & vbNewLine & _
                                        "//----Object Commands----" & vbNewLine & vbNewLine & _
                                        "//----Header Commands----" & vbNewLine & vbNewLine

    Public Const DecompiledComment As String = "//----------------------------" & vbNewLine & _
                                                "//Decompiled random map script" & vbNewLine & _
                                                "//----------------------------" & vbNewLine
    '------------------Public Functions/Subs etc--------------------

    ' Name: Sub InitVars
    ' Parameters: None
    ' Returns: none
    ' Purpose: Set module level variables to initial values

    Public Sub InitVars()

        CommandParNo(1) = 7 '/island
        CommandParNo(2) = 6 '/rsgen
        CommandParNo(3) = 0 '/smooth
        CommandParNo(4) = 5 '/wildies
        CommandParNo(5) = 5 '/trees
        CommandParNo(6) = 11 '/head

        CommandParNo(7) = 7 '/object
        CommandParNo(8) = 1 '/landscape
        CommandParNo(9) = 0 '/spells - special
        CommandParNo(10) = 0 '/huts - special
        CommandParNo(11) = 0 '/god - special
    End Sub
End Module
End Namespace
