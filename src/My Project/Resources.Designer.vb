Namespace My.Resources

    ''' <summary>
    ''' Reads the strings of My Project\Resources.resx, which the build embeds as MoxaPortTest.Resources.
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property ResourceManager As New Global.System.Resources.ResourceManager("MoxaPortTest.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property PortTooltip As String
            Get
                Return ResourceManager.GetString("PortTooltip")
            End Get
        End Property

    End Module

End Namespace
