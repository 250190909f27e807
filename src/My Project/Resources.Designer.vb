' Acceso a los recursos de Resources.resx (imagenes de los sellos y de los pies de firma).
Namespace My.Resources
    <HideModuleName()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("SelladoPdf.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property piers() As Byte()
            Get
                Return ResourceManager.GetObject("piers")
            End Get
        End Property

        Friend ReadOnly Property PieFirmaFR() As Byte()
            Get
                Return ResourceManager.GetObject("PieFirmaFR")
            End Get
        End Property
    End Module
End Namespace
