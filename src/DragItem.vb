' Holds a data type, an icon bitmap and a rotate/flip setting, all fixed once by the constructor
' and then exposed only through read-only properties.
Imports System
Imports System.Drawing
Public Class DragItem


    Private m_DragDataType As System.Type = Nothing
    Private m_DragDataIcon As Bitmap = Nothing
    Private m_RotateFlipType As RotateFlipType = RotateFlipType.RotateNoneFlipNone

    Public Sub New(ByVal t As Type, ByVal i As Bitmap, Optional ByVal m As Integer = 0)
        Me.m_DragDataType = t
        Me.m_DragDataIcon = i
        ' CType casts the integer to the enum without checking it, so the default 0 becomes
        ' RotateNoneFlipNone and an undefined number is stored unchanged.
        m_RotateFlipType = CType(m, RotateFlipType)
    End Sub

    Public ReadOnly Property DragDataType() As Type
        Get
            Return Me.m_DragDataType
        End Get
    End Property

    Public ReadOnly Property DragDataIcon() As Bitmap
        Get
            Return Me.m_DragDataIcon
        End Get
    End Property

    Public ReadOnly Property RotateFlipType() As RotateFlipType
        Get
            Return Me.m_RotateFlipType
        End Get
    End Property

End Class
