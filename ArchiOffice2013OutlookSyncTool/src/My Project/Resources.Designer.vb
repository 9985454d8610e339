Namespace My.Resources

    ''' <summary>
    ''' The tool's strings, read from My Project\Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ArchiOffice2013OutlookSyncTool.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>The caption of the tool's messages.</summary>
        Friend ReadOnly Property ApplicationName() As String
            Get
                Return ResourceManager.GetString("ApplicationName")
            End Get
        End Property

        ''' <summary>The name part of the update file on the update server.</summary>
        Friend ReadOnly Property CompactProductCode() As String
            Get
                Return ResourceManager.GetString("CompactProductCode")
            End Get
        End Property
    End Module
End Namespace
