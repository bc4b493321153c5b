' Holds a table of 100 commands, each a one-byte type plus from and to arrays of 16 shorts, all
' created up front so any slot can be indexed.
Namespace RMSEdit.RMS

    Public Class RandomMapScript

        Public Commands() As RandomMapCommand

        Public Sub New()
            ReDim Commands(99)
            Dim i As Integer
            For i = 0 To 99
                Commands(i) = New RandomMapCommand
            Next i
        End Sub

    End Class

    Public Class RandomMapCommand

        Public CommandType As Byte

        Public FromParameters() As Short

        Public ToParameters() As Short

        Public Sub New()
            ReDim FromParameters(15)
            ReDim ToParameters(15)
        End Sub

    End Class

End Namespace
