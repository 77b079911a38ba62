Imports System.Data.SqlClient

Namespace RenleTro.GalaxyTRACK.AIM

    ''' <summary>
    ''' Column reads and typed parameters for the data service. A nullable parameter sends Nothing,
    ''' an empty string or an unset date as NULL.
    ''' </summary>
    Public Module DataHelpers

        Public Const CLPTagID_LENGTH As Integer = 50
        Public Const ErrorMsg_LENGTH As Integer = 128
        Public Const StationName_LENGTH As Integer = 50
        Public Const Code1_LENGTH As Integer = 10

        Public Function CDbToDate(ByVal Value As Object, ByVal DefaultValue As DateTime) As DateTime
            Return RenleTro.ObjectToDateTime(Value, DefaultValue)
        End Function

        Public Function CDbToStr(ByVal Value As Object, Optional ByVal DefaultValue As String = "") As String
            Return RenleTro.ObjectToString(Value, DefaultValue, False)
        End Function

        Public Function CDbToInt32(ByVal Value As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
            Return RenleTro.ObjectToInt32(Value, DefaultValue)
        End Function

        Public Function NewDateTimeOffsetParam(ByVal Name As String, ByVal Value As DateTimeOffset, ByVal IsNullable As Boolean) As SqlParameter
            ' Only DateTimeOffset.MinValue counts as unset. With IsNullable True it becomes
            ' Nothing, which NewParam turns into DBNull. With IsNullable False, MinValue itself is
            ' sent.
            Return NewParam(Name, SqlDbType.DateTimeOffset, If(IsNullable AndAlso Value = DateTimeOffset.MinValue, Nothing, CObj(Value)))
        End Function

        Public Function NewNVarcharParam(ByVal Name As String, ByVal Value As String, Optional ByVal Size As Integer = 4000, Optional ByVal IsNullable As Boolean = True) As SqlParameter
            ' In Visual Basic, Value = "" is also True for Nothing, so with IsNullable True both
            ' are sent as NULL. With IsNullable False an empty string is sent as empty, and
            ' Nothing still becomes DBNull through NewParam.
            Dim Prm As SqlParameter = NewParam(Name, SqlDbType.NVarChar, If(IsNullable AndAlso Value = "", Nothing, Value))
            Prm.Size = Size
            Return Prm
        End Function

        Public Function NewVarcharParam(ByVal Name As String, ByVal Value As Object) As SqlParameter
            ' Only Nothing becomes NULL here: an empty string is sent as an empty string. Any
            ' other object is turned into text by CStr, so 42 is sent as "42".
            Return NewParam(Name, SqlDbType.VarChar, If(Value Is Nothing, Nothing, CStr(Value)))
        End Function

        Public Function NewSmallIntParam(ByVal Name As String, ByVal Value As Integer) As SqlParameter
            ' CShort throws an OverflowException for values outside -32768 to 32767, so 40000
            ' fails here instead of reaching the database.
            Return NewParam(Name, SqlDbType.SmallInt, CShort(Value))
        End Function

        Public Function NewFloatParam(ByVal Name As String, ByVal Value As Double) As SqlParameter
            Return NewParam(Name, SqlDbType.Float, Value)
        End Function

        Public Function NewLogicalParam(ByVal Name As String, ByVal Value As Boolean, ByVal IsNullable As Boolean) As SqlParameter
            Return NewParam(Name, SqlDbType.Bit, Value)
        End Function

        Private Function NewParam(ByVal Name As String, ByVal Type As SqlDbType, ByVal Value As Object) As SqlParameter
            ' The binary If replaces only Nothing, so a boxed value type is sent as given and only
            ' Nothing becomes DBNull.Value.
            Return New SqlParameter(Name, Type) With {.Value = If(Value, DBNull.Value)}
        End Function

    End Module

End Namespace

Namespace RenleTro.GalaxyTRACK.AIM.Managers

    ''' <summary>
    ''' Holds the host's managers.
    ''' </summary>
    Public Class SystemManager
        ''' <summary>
        ''' Created with each SystemManager and never reassigned in the shown code, so every holder
        ''' of that SystemManager shares one StationManager.
        ''' </summary>
        Public ReadOnly Property StationManager As New GalaxyTRACK_Host.StationManager
    End Class

End Namespace
