' Stand-in for the maker's RenleTro framework library (not to be had): SQL Server command helpers.
Imports System.Data.SqlClient

Namespace RenleTro.Data

    Public Class SqlConnectionManager
        ''' <summary>Set by the program from its connection string setting.</summary>
        Public Shared Property DefaultConnectionString As String

        Public Function ConnectionString() As String
            Return DefaultConnectionString
        End Function
    End Class

    Public Module Commands

        ''' <summary>A command text with no blank in it names a stored procedure.</summary>
        Public Function GetCommand(ByVal CommandText As String, ByVal Connection As SqlConnection) As SqlCommand
            Dim Cmd As New SqlCommand(CommandText, Connection)
            If Not CommandText.Trim().Contains(" ") Then Cmd.CommandType = CommandType.StoredProcedure
            Return Cmd
        End Function

        Public Function GetParameter(ByVal Name As String, ByVal Value As Object) As SqlParameter
            Return GetParameter(Name, Value, True)
        End Function

        ''' <summary>Nothing, and on a nullable parameter an empty string, is sent as NULL.</summary>
        Public Function GetParameter(ByVal Name As String, ByVal Value As Object, ByVal IsNullable As Boolean) As SqlParameter
            If Value Is Nothing OrElse (IsNullable AndAlso TypeOf Value Is String AndAlso CStr(Value) = "") Then Value = DBNull.Value
            Dim Prm As New SqlParameter(If(Name.StartsWith("@"), Name, "@" & Name), Value)
            If TypeOf Value Is DateTime Then Prm.SqlDbType = SqlDbType.DateTime2
            Prm.IsNullable = IsNullable
            Return Prm
        End Function

        Public Function GetParameter(ByVal Name As String, ByVal Value As String, ByVal Size As Integer, ByVal IsNullable As Boolean) As SqlParameter
            Dim Prm As SqlParameter = GetParameter(Name, CObj(Value), IsNullable)
            Prm.SqlDbType = SqlDbType.NVarChar
            Prm.Size = Size
            Return Prm
        End Function

    End Module

End Namespace
