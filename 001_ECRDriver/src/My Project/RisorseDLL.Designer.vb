Namespace My.Resources
    ''' <summary>
    ''' The project's own resources, read through ResourceManager by resource name.
    ''' </summary>
    Friend Module RisorseDLL
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ECRDriver.RisorseDLL", GetType(RisorseDLL).Assembly)
                End If
                Return resourceMan
            End Get
        End Property
    End Module
End Namespace
