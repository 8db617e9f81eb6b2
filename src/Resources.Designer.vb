Namespace My.Resources

    ''' <summary>
    ''' The program's resources (the tray icons), read from Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private m_objResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If m_objResourceManager Is Nothing Then
                    m_objResourceManager = New Global.System.Resources.ResourceManager("ValvoNia.Resources", GetType(Resources).Assembly)
                End If
                Return m_objResourceManager
            End Get
        End Property

        Friend ReadOnly Property NetOff() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("NetOff"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property NETHOOD() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("NETHOOD"), System.Drawing.Icon)
            End Get
        End Property

    End Module

End Namespace
