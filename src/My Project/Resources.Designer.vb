Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The project's resources (My Project\Resources.resx).
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("velletec.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The settings dialog's icon, a blank placeholder.
        ''' </summary>
        Friend ReadOnly Property theta3() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("theta3"), Global.System.Drawing.Icon)
            End Get
        End Property

    End Module

End Namespace
