Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GalaxyTRACK_Host.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        Friend ReadOnly Property strPaintSelectByFromPartColorCode() As String
            Get
                Return ResourceManager.GetString("strPaintSelectByFromPartColorCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property strPaintSelectByToPartColorCode() As String
            Get
                Return ResourceManager.GetString("strPaintSelectByToPartColorCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property strPaintSelectByPaintedPart() As String
            Get
                Return ResourceManager.GetString("strPaintSelectByPaintedPart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property str_Paint_SELECT() As String
            Get
                Return ResourceManager.GetString("str_Paint_SELECT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property str_Colors_SELECT_ByColorCode() As String
            Get
                Return ResourceManager.GetString("str_Colors_SELECT_ByColorCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property str_Colors_SELECT() As String
            Get
                Return ResourceManager.GetString("str_Colors_SELECT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property str_ProcessCodes_SELECT() As String
            Get
                Return ResourceManager.GetString("str_ProcessCodes_SELECT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property str_TagObservation_INSERT() As String
            Get
                Return ResourceManager.GetString("str_TagObservation_INSERT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property str_HookObservation_INSERT() As String
            Get
                Return ResourceManager.GetString("str_HookObservation_INSERT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property str_Station_LogOn() As String
            Get
                Return ResourceManager.GetString("str_Station_LogOn", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnTimestamp() As String
            Get
                Return ResourceManager.GetString("ColumnTimestamp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnFromPart() As String
            Get
                Return ResourceManager.GetString("ColumnFromPart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnToPart() As String
            Get
                Return ResourceManager.GetString("ColumnToPart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnDescription() As String
            Get
                Return ResourceManager.GetString("ColumnDescription", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnColorCode() As String
            Get
                Return ResourceManager.GetString("ColumnColorCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnStatus() As String
            Get
                Return ResourceManager.GetString("ColumnStatus", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnProcessCode() As String
            Get
                Return ResourceManager.GetString("ColumnProcessCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnColorDesc() As String
            Get
                Return ResourceManager.GetString("ColumnColorDesc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnColorShortDesc() As String
            Get
                Return ResourceManager.GetString("ColumnColorShortDesc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnProcessDesc() As String
            Get
                Return ResourceManager.GetString("ColumnProcessDesc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnProcessShortDesc() As String
            Get
                Return ResourceManager.GetString("ColumnProcessShortDesc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnStationName() As String
            Get
                Return ResourceManager.GetString("ColumnStationName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnStationIP() As String
            Get
                Return ResourceManager.GetString("ColumnStationIP", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERROR_MSG_QUERY_NOT_RUN() As String
            Get
                Return ResourceManager.GetString("ERROR_MSG_QUERY_NOT_RUN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChannelError() As String
            Get
                Return ResourceManager.GetString("ChannelError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChannelReceivedCode() As String
            Get
                Return ResourceManager.GetString("ChannelReceivedCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChannelHookError() As String
            Get
                Return ResourceManager.GetString("ChannelHookError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DBPurgeManager() As String
            Get
                Return ResourceManager.GetString("DBPurgeManager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DBPurgeManagerThreadStarting() As String
            Get
                Return ResourceManager.GetString("DBPurgeManagerThreadStarting", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DBPurgeManagerThreadShuttingDown() As String
            Get
                Return ResourceManager.GetString("DBPurgeManagerThreadShuttingDown", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DatabasePurgeError() As String
            Get
                Return ResourceManager.GetString("DatabasePurgeError", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
