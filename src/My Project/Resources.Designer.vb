Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The project's own resources, from My Project\Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("MailBeat.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property iStock_000012652539XSmall() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("iStock_000012652539XSmall"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
