<DebuggerNonUserCode, HideModuleName>
Public Module ResourcesMessage

    Public ReadOnly Property ResourceManager As New System.Resources.ResourceManager("FnetResources.ResourcesMessage", GetType(ResourcesMessage).Assembly)

    Public Property Culture As System.Globalization.CultureInfo

    Public ReadOnly Property Message_Flowsheet_Dynamic As String
        Get
            Return ResourceManager.GetString("Message_Flowsheet_Dynamic", Culture)
        End Get
    End Property

    Public ReadOnly Property Message_ConfirmDeleteUnitOperations As String
        Get
            Return ResourceManager.GetString("Message_ConfirmDeleteUnitOperations", Culture)
        End Get
    End Property

    Public ReadOnly Property Message_NoObjectSelected As String
        Get
            Return ResourceManager.GetString("Message_NoObjectSelected", Culture)
        End Get
    End Property

    Public ReadOnly Property Message_NoSelection As String
        Get
            Return ResourceManager.GetString("Message_NoSelection", Culture)
        End Get
    End Property
End Module
