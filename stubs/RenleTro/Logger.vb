' Stand-in for the maker's RenleTro framework library (not to be had): logging, one line per call on
' standard output, with time and level.
Namespace RenleTro

    Public Class Logger

        Public Enum LogLevel
            Verbose
            WarningLevel
            Information
            Info
            InformationalMessage
            Message
            Notice
            Warning
            [Error]
            Exception
        End Enum

        Private Shared ReadOnly mLock As New Object

        Public Shared Sub Log(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Dim Text As String = Format
            If Args IsNot Nothing AndAlso Args.Length > 0 Then
                Try
                    Text = String.Format(Format, Args)
                Catch ex As FormatException
                    Text = Format & " " & String.Join(" ", Args)
                End Try
            End If
            SyncLock mLock
                Console.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}", DateTime.Now, Level, Text)
                Console.Out.Flush()
            End SyncLock
        End Sub

    End Class

    ''' <summary>Conversion and file helpers of the framework.</summary>
    Public Module Helpers

        Public Function ObjectToString(ByVal Value As Object, ByVal DefaultValue As String, ByVal TrimValue As Boolean) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
            Return If(TrimValue, Value.ToString().Trim(), Value.ToString())
        End Function

        Public Function ObjectToInt32(ByVal Value As Object, ByVal DefaultValue As Integer) As Integer
            If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
            Return Convert.ToInt32(Value)
        End Function

        Public Function ObjectToDateTime(ByVal Value As Object, ByVal DefaultValue As DateTime) As DateTime
            If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
            If TypeOf Value Is DateTimeOffset Then Return CType(Value, DateTimeOffset).DateTime
            Return Convert.ToDateTime(Value)
        End Function

        Public Sub WriteToLogFile(ByVal Level As Logger.LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
            Logger.Log(Level, Format, Args)
        End Sub

        Public Function GetLocalCurrentDateTime() As DateTime
            Return DateTime.Now
        End Function

    End Module

    Public Class FileString
        ''' <summary>The path as a folder path, ending with the directory separator.</summary>
        Public Shared Function DirForPath(ByVal Path As String) As String
            If Path.EndsWith(IO.Path.DirectorySeparatorChar) Then Return Path
            Return Path & IO.Path.DirectorySeparatorChar
        End Function
    End Class

End Namespace
