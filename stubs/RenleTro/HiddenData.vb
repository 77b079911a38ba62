' Inert stand-ins for the program's own hidden-data readers. They decode nothing: ReadAll hands back the
' bytes of the stream it is given, or zeros where there is none, so every hidden number reads as 0;
' DecodeString gives an empty string.
Namespace App.Instances

    Public NotInheritable Class StreamByteReader
        ''' <summary>Long enough for every offset the program reads.</summary>
        Private Const ZERO_BUFFER_LENGTH As Integer = 4096

        Public Shared Function ReadAll(ByVal Key As Long, ByVal Source As IO.Stream) As Byte()
            If Source Is Nothing Then Return New Byte(ZERO_BUFFER_LENGTH - 1) {}
            Using Buffer As New IO.MemoryStream
                Source.CopyTo(Buffer)
                Return Buffer.ToArray()
            End Using
        End Function
    End Class

    Public NotInheritable Class StringResources
        Public Shared Function DecodeString(ByVal Offset As Integer) As String
            Return ""
        End Function
    End Class

End Namespace
