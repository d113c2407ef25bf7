Public NotInheritable Class Common
    Public Enum en_Alignement
        Center
        Left
        Right
        Top
        TopRight
        BottomRight
        Bottom
        BottomLeft
        TopLeft
    End Enum

    ''' <summary>
    ''' The unit sets a value can be shown in (UnitsAndFormats.xml).
    ''' </summary>
    Public Enum en_Units
        SI
        Metric
        British
    End Enum

    ''' <summary>
    ''' The quantity of a value, which picks its conversion from SI. None is not converted.
    ''' </summary>
    Public Enum en_UnitEnum
        None
        pressure
        EnergyPerUnitTime
        Length
        MassFlow
        MolWt
        MolarFlow
        Noise
        RhoV2
        Temperature
        Velocity
    End Enum

    ''' <summary>
    ''' Where the next annotation goes and the name it takes.
    ''' </summary>
    Public Shared Property CurrentNodeLocation As PointF
    Public Shared Property CurrentNodeName As String = String.Empty

    ''' <summary>
    ''' Converts an SI value into the unit set; an unknown value (-32767) stays unknown.
    ''' </summary>
    Public Shared Function GetValueInUnit(value As Double, quantity As en_UnitEnum, unitSet As en_Units) As Double
        If value = DoubleSimVar.Unknown Then Return value
        Dim unit = XmlUtility.GetUnit("kind", quantity.ToString(), unitSet)
        If unit Is Nothing Then Return value
        Return value * CDbl(unit.Attribute("factor")) + If(CType(unit.Attribute("offset"), Double?), 0)
    End Function
End Class

''' <summary>
''' A value kept in SI together with its quantity. -32767 means unknown.
''' </summary>
<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class DoubleSimVar
    Public Const Unknown As Double = -32767

    Public Sub New(quantity As Common.en_UnitEnum, Optional value As Double = Unknown)
        Me.Quantity = quantity
        Me.Value = value
    End Sub

    Public ReadOnly Property Quantity As Common.en_UnitEnum
    Public Property Value As Double

    Public ReadOnly Property IsKnown As Boolean
        Get
            Return Value <> Unknown
        End Get
    End Property

    Public Function GetValue(unitSet As Common.en_Units) As Double
        Return Common.GetValueInUnit(Value, Quantity, unitSet)
    End Function

    Public Overrides Function ToString() As String
        Return Value.ToString()
    End Function

    Public Function Clone() As DoubleSimVar
        Return New DoubleSimVar(Quantity, Value)
    End Function
End Class

''' <summary>
''' Reads UnitsAndFormats.xml, embedded in this assembly: per quantity and unit set the unit text
''' and the conversion from SI (shown = SI * factor + offset), and per type and property the .NET
''' number format of its value.
''' </summary>
Public NotInheritable Class XmlUtility
    Private Shared ReadOnly m_Data As XElement = XElement.Load(GetType(XmlUtility).Assembly.GetManifestResourceStream("UnitsAndFormats.xml"))

    ''' <summary>
    ''' The unit text, e.g. "kPa" for "Pressure" in SI; empty for a quantity without unit.
    ''' </summary>
    Public Shared Function GetUnitString(unitSet As Common.en_Units, name As String) As String
        Dim unit = GetUnit("name", name, unitSet)
        Return If(unit Is Nothing, String.Empty, unit.@text)
    End Function

    ''' <summary>
    ''' The number format, e.g. "F2" for ("Result", "PresProp"); empty when none is given.
    ''' </summary>
    Public Shared Function GetFormat(typeName As String, propertyName As String) As String
        Return If(m_Data.<Format>.FirstOrDefault(Function(f) f.@type = typeName AndAlso f.@property = propertyName)?.@format, String.Empty)
    End Function

    ''' <summary>
    ''' The unit element of the quantity whose attribute key (name or kind) has the given value.
    ''' </summary>
    Friend Shared Function GetUnit(key As String, value As String, unitSet As Common.en_Units) As XElement
        Return m_Data.<Quantity>.Where(Function(q) q.Attribute(key)?.Value = value).<Unit>.FirstOrDefault(Function(u) u.@set = unitSet.ToString())
    End Function
End Class
