'------------------------------------------------------------------------------
' The strongly typed access to My Project/Resources.resx (My.Resources).
'------------------------------------------------------------------------------

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("DataIntegrationWizard.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' A blank image for buttons that show no icon.
        ''' </summary>
        Friend ReadOnly Property no_icon() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("no_icon"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
