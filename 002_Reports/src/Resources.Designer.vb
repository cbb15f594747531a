Namespace My.Resources
    ''' <summary>
    ''' Strongly typed access to Resources.resx.
    ''' </summary>
    Friend Module Resources
        Private m_ResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If m_ResourceManager Is Nothing Then
                    m_ResourceManager = New Global.System.Resources.ResourceManager("Reports.Resources", GetType(Resources).Assembly)
                End If
                Return m_ResourceManager
            End Get
        End Property

        ''' <summary>The program's image (wait form icon).</summary>
        Friend ReadOnly Property WelneVio As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("WelneVio"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
