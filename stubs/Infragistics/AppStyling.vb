' Stand-in for the commercial application styling component named by this namespace: it keeps the
' style settings the designer gives each control and applies no style.
Imports System.ComponentModel

Namespace Infragistics.Win

    Public Enum DefaultableBoolean
        [Default]
    End Enum

End Namespace

Namespace Infragistics.Win.AppStyling.Runtime

    Public Class InboxControlStyler
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly m_Settings As New Dictionary(Of Control, InboxControlStyleSettings)

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Sub SetStyleSettings(control As Control, settings As InboxControlStyleSettings)
            m_Settings(control) = settings
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

    End Class

    Public Class InboxControlStyleSettings

        Public Sub New(styleName As String, themed As DefaultableBoolean)
            Me.StyleName = styleName
            Me.Themed = themed
        End Sub

        Public ReadOnly Property StyleName As String

        Public ReadOnly Property Themed As DefaultableBoolean

    End Class

End Namespace
