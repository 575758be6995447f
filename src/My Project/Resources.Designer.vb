Namespace My.Resources

    ' Strongly typed access to the strings of My Project\Resources.resx
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("AOQBClient2011Net.Resources",
                                                                              GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ' The product code that names the update files
        Friend ReadOnly Property CompactProductCode() As String
            Get
                Return ResourceManager.GetString("CompactProductCode")
            End Get
        End Property

    End Module

End Namespace
