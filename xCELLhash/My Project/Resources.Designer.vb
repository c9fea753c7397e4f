Namespace My.Resources

    ''' <summary>
    ''' The add-in's resources from My Project\Resources.resx: the ribbon XML.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("xCELLhash.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ribbon() As String
            Get
                Return ResourceManager.GetString("ribbon")
            End Get
        End Property
    End Module
End Namespace
