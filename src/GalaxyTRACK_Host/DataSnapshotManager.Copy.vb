Imports System.Data.SqlClient
Imports RenleTro.Logger

Namespace GalaxyTRACK_Host
Partial Public Class DataSnapshotManager

    Protected Const CopyHostTablesDelaySeconds As Integer = 60
    Protected Const CopyHostTablesRetrySeconds As Integer = 15
    Protected Const SecondsToWaitForResponse As Integer = 15

    ''' <summary>
    ''' Replaces the destination table's rows with the source's, in one transaction on the
    ''' destination. A failure is logged and gives False, and the destination is left as it was.
    ''' </summary>
    Protected Function SqlCopyTableFromSrcToDst(ByVal SrcSqlConn As SqlConnection, ByVal DstSqlConn As SqlConnection, ByVal TableName As String) As Boolean
        ' Closing brackets are doubled so the whole name is one bracketed identifier. For example,
        ' "Parts]x" gives "[Parts]]x]", and "dbo.Parts" gives "[dbo.Parts]", a single name rather
        ' than a schema and a table. A Nothing TableName throws here, outside the Try, so it
        ' reaches the caller unlogged.
        Dim QuotedName As String = "[" & TableName.Replace("]", "]]") & "]"
        Try
            Dim ColumnNames As New List(Of String)
            Dim Rows As New List(Of Object())
            ' Neither connection is opened here; a closed one throws, which is logged and gives
            ' False. The source is read into memory in full, and its reader is closed before the
            ' destination is touched, so a failed read leaves the destination unchanged.
            Using SrcCmd As New SqlCommand("SELECT * FROM " & QuotedName, SrcSqlConn)
                Using SrcRdr As SqlDataReader = SrcCmd.ExecuteReader()
                    For Col As Integer = 0 To SrcRdr.FieldCount - 1
                        ColumnNames.Add("[" & SrcRdr.GetName(Col) & "]")
                    Next
                    While SrcRdr.Read()
                        Dim Values(SrcRdr.FieldCount - 1) As Object
                        SrcRdr.GetValues(Values)
                        Rows.Add(Values)
                    End While
                End Using
            End Using

            ' If any step before Commit throws, the Using disposes the uncommitted transaction,
            ' which rolls back the delete and every insert. An empty source commits an empty
            ' destination table.
            Using Trn As SqlTransaction = DstSqlConn.BeginTransaction()
                Using DelCmd As New SqlCommand("DELETE FROM " & QuotedName, DstSqlConn, Trn)
                    DelCmd.ExecuteNonQuery()
                End Using
                ' Parameter names follow column positions, so three columns give VALUES
                ' (@p0,@p1,@p2). Each row's values are added in that same order, with DBNull
                ' wherever GetValues returned it.
                Dim ParamNames = Enumerable.Range(0, ColumnNames.Count).Select(Function(i) "@p" & i)
                Using InsCmd As New SqlCommand(String.Format("INSERT INTO {0} ({1}) VALUES ({2})", QuotedName, String.Join(",", ColumnNames), String.Join(",", ParamNames)), DstSqlConn, Trn)
                    For Each Values As Object() In Rows
                        InsCmd.Parameters.Clear()
                        For Col As Integer = 0 To Values.Length - 1
                            InsCmd.Parameters.AddWithValue("@p" & Col, Values(Col))
                        Next
                        InsCmd.ExecuteNonQuery()
                    Next
                End Using
                Trn.Commit()
            End Using
            Return True
        Catch ex As Exception
            LogException(LogLevel.Exception, ex, "Exception while copying table '{0}'", TableName)
            Return False
        End Try
    End Function

End Class
End Namespace
