Namespace My.Resources
    ''' <summary>
    ''' Strongly typed access to Resources.resx.
    ''' </summary>
    Friend Module Resources
        Private m_ResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If m_ResourceManager Is Nothing Then
                    m_ResourceManager = New Global.System.Resources.ResourceManager("WelneVio.Resources", GetType(Resources).Assembly)
                End If
                Return m_ResourceManager
            End Get
        End Property

        ''' <summary>T-SQL script that creates the scalar function dbo.ugrzogrz (Resources/ugrzogrz.sql).</summary>
        Friend ReadOnly Property ugrzogrz As String
            Get
                Return ResourceManager.GetString("ugrzogrz")
            End Get
        End Property
    End Module
End Namespace
