' Part of the SQL Server stand-in: turns the T-SQL forms the program sends, and its schema uses, into
' SQLite's.
Imports System.Text.RegularExpressions

Friend Class Translated
    Public Sql As String
    ''' <summary>The variable of a trailing SELECT @x=@@ROWCOUNT, or Nothing.</summary>
    Public RowCountVariable As String
End Class

Friend Module Translate

    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    ''' <summary>Returns Nothing for a batch that only creates a procedure (it is registered here).</summary>
    Friend Function ToSqlite(ByVal TSql As String) As Translated
        Dim Result As New Translated
        Dim Sql As String = Regex.Replace(TSql, "\bdbo\.", "", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "^\s*SET\s+\w+\s+(ON|OFF)\s*;?", "", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

        Dim Proc As Match = Regex.Match(Sql, "^\s*CREATE\s+PROC(?:EDURE)?\s+\[?(\w+)\]?.*?\bAS\s+(?:BEGIN\b(.*)\bEND|(.*))\s*;?\s*$", Opts)
        If Proc.Success Then
            SyncLock Procedures
                Procedures(Proc.Groups(1).Value) = Proc.Groups(2).Value & Proc.Groups(3).Value
            End SyncLock
            Return Nothing
        End If

        Dim RowCount As Match = Regex.Match(Sql, "\bSELECT\s+(@\w+)\s*=\s*@@ROWCOUNT\s*;?", RegexOptions.IgnoreCase)
        If RowCount.Success Then
            Result.RowCountVariable = RowCount.Groups(1).Value
            Sql = Sql.Remove(RowCount.Index, RowCount.Length)
        End If

        ' DELETE TOP (n) table WHERE ... deletes at most n of the matching rows.
        Sql = Regex.Replace(Sql, "\bDELETE\s+TOP\s*\(\s*(@?\w+)\s*\)\s+(?:FROM\s+)?(\[?\w+\]?)\s*(WHERE\s+.*?)?\s*;?\s*$",
                            "DELETE FROM $2 WHERE rowid IN (SELECT rowid FROM $2 $3 LIMIT $1)", Opts)
        ' SELECT TOP (n) ... becomes ... LIMIT n at the end of the statement.
        Sql = Regex.Replace(Sql, "\bSELECT\s+TOP\s*(?:\(\s*(@?\w+)\s*\)|(\d+))\s+(.*?)\s*;?\s*$", "SELECT $3 LIMIT $1$2", Opts)
        ' Identity columns become SQLite's auto-numbered row ids.
        Sql = Regex.Replace(Sql, "\b(\w+)\s+(?:big)?int\s+IDENTITY\s*(?:\(\s*\d+\s*,\s*\d+\s*\))?(?:\s+NOT\s+NULL)?(?:\s+PRIMARY\s+KEY)?",
                            "$1 INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        ' N'text' is a Unicode literal; SQLite's literals already are.
        Sql = Regex.Replace(Sql, "\bN'", "'")
        Result.Sql = Sql
        Return Result
    End Function

End Module
