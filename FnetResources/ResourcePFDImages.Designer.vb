''' <summary>
''' The diagram's icons: Blank, and per unit type "{Type}0", "{Type}_Ignored" and "{Type}0_WireFrame", read by name.
''' </summary>
<DebuggerNonUserCode, HideModuleName>
Public Module ResourcePFDImages

    Public ReadOnly Property ResourceManager As New System.Resources.ResourceManager("FnetResources.ResourcePFDImages", GetType(ResourcePFDImages).Assembly)

    Public Property Culture As System.Globalization.CultureInfo

    Public ReadOnly Property Blank As Bitmap
        Get
            Return CType(ResourceManager.GetObject("Blank", Culture), Bitmap)
        End Get
    End Property

    Public ReadOnly Property Connector0 As Bitmap
        Get
            Return CType(ResourceManager.GetObject("Connector0", Culture), Bitmap)
        End Get
    End Property

    Public ReadOnly Property Pipe0 As Bitmap
        Get
            Return CType(ResourceManager.GetObject("Pipe0", Culture), Bitmap)
        End Get
    End Property
End Module
