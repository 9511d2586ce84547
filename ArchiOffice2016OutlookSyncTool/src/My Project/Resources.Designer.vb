Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The strings of My Project\Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ArchiOffice2016OutlookSyncTool.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>The caption of the tool's message boxes.</summary>
        Friend ReadOnly Property ApplicationName() As String
            Get
                Return ResourceManager.GetString("ApplicationName")
            End Get
        End Property

        ''' <summary>The product code that names the update list, e.g. AOQutlook2016Updates.txt.</summary>
        Friend ReadOnly Property CompactProductCode() As String
            Get
                Return ResourceManager.GetString("CompactProductCode")
            End Get
        End Property
    End Module
End Namespace
