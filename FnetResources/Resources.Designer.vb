<DebuggerNonUserCode, HideModuleName>
Public Module Resources

    Public ReadOnly Property ResourceManager As New System.Resources.ResourceManager("FnetResources.Resources", GetType(Resources).Assembly)

    Public Property Culture As System.Globalization.CultureInfo

    Public ReadOnly Property Context_Cut As String
        Get
            Return ResourceManager.GetString("Context_Cut", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_Copy As String
        Get
            Return ResourceManager.GetString("Context_Copy", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_Paste As String
        Get
            Return ResourceManager.GetString("Context_Paste", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_Delete As String
        Get
            Return ResourceManager.GetString("Context_Delete", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_Select As String
        Get
            Return ResourceManager.GetString("Context_Select", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_LoacteObject As String
        Get
            Return ResourceManager.GetString("Context_LoacteObject", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_Rotate As String
        Get
            Return ResourceManager.GetString("Context_Rotate", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_Rotate90 As String
        Get
            Return ResourceManager.GetString("Context_Rotate90", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_Rotate180 As String
        Get
            Return ResourceManager.GetString("Context_Rotate180", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_Rotate270 As String
        Get
            Return ResourceManager.GetString("Context_Rotate270", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_HFlip As String
        Get
            Return ResourceManager.GetString("Context_HFlip", Culture)
        End Get
    End Property

    Public ReadOnly Property Context_VFilp As String
        Get
            Return ResourceManager.GetString("Context_VFilp", Culture)
        End Get
    End Property

    Public ReadOnly Property Enum_SoundPowerLevel As String
        Get
            Return ResourceManager.GetString("Enum_SoundPowerLevel", Culture)
        End Get
    End Property

    Public ReadOnly Property SavePFDtoFile As String
        Get
            Return ResourceManager.GetString("SavePFDtoFile", Culture)
        End Get
    End Property

    Public ReadOnly Property Wizard_BravilioFlareSystemAnalyzer As String
        Get
            Return ResourceManager.GetString("Wizard_BravilioFlareSystemAnalyzer", Culture)
        End Get
    End Property

    Public ReadOnly Property Print_Version As String
        Get
            Return ResourceManager.GetString("Print_Version", Culture)
        End Get
    End Property

    Public ReadOnly Property Print_UserName As String
        Get
            Return ResourceManager.GetString("Print_UserName", Culture)
        End Get
    End Property

    Public ReadOnly Property Print_JobCode As String
        Get
            Return ResourceManager.GetString("Print_JobCode", Culture)
        End Get
    End Property

    Public ReadOnly Property Print_Project As String
        Get
            Return ResourceManager.GetString("Print_Project", Culture)
        End Get
    End Property

    Public ReadOnly Property Print_Description As String
        Get
            Return ResourceManager.GetString("Print_Description", Culture)
        End Get
    End Property

    Public ReadOnly Property Print_Scenario As String
        Get
            Return ResourceManager.GetString("Print_Scenario", Culture)
        End Get
    End Property

    Public ReadOnly Property Print_Label As String
        Get
            Return ResourceManager.GetString("Print_Label", Culture)
        End Get
    End Property

    Public ReadOnly Property Print_PFD As String
        Get
            Return ResourceManager.GetString("Print_PFD", Culture)
        End Get
    End Property

    Public ReadOnly Property aspenone_white As Bitmap
        Get
            Return CType(ResourceManager.GetObject("aspenone_white", Culture), Bitmap)
        End Get
    End Property
End Module
