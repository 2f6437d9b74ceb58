' Holds unit-of-measure display formats (length, time, frequency, speed, force, mass, area,
' volume, voltage, current, charge, resistance, capacitance) as public string fields on one shared
' instance. Each field's Translatable attribute pairs the field's name with a composite format
' text in which {0} is the slot for a number. For example,
' String.Format(UnitTexts.Instance.Meters, 5) yields "5 m" when the field holds its attribute's
' text. Most texts put a space before the symbol, but VoltAlternatingCurrent and VoltDirectCurrent
' do not, so 12 becomes "12VAC". The private constructor runs once, when Instance is first
' created, and registers the object with Lingu.
Imports Teltatro.Lingu.Lingu.Attributes

Namespace Texts

''' <summary>Represents unit translations.</summary>
Public NotInheritable Class UnitTexts

    ''' <summary>The Lingu instance key.</summary>
    Private ReadOnly LinguInstanceKey As Long

    ''' <summary>{0} nm.</summary>
    <Translatable("Nanometers",
                  "{0} nm")>
    Public Nanometers As String

    ''' <summary>{0} µm.</summary>
    <Translatable("Micrometers",
                  "{0} µm")>
    Public Micrometers As String

    ''' <summary>{0} mm.</summary>
    <Translatable("Millimeters",
                  "{0} mm")>
    Public Millimeters As String

    ''' <summary>{0} cm.</summary>
    <Translatable("Centimeters",
                  "{0} cm")>
    Public Centimeters As String

    ''' <summary>{0} m.</summary>
    <Translatable("Meters",
                  "{0} m")>
    Public Meters As String

    ''' <summary>{0} km.</summary>
    <Translatable("Kilometers",
                  "{0} km")>
    Public Kilometers As String

    ''' <summary>{0} ms.</summary>
    <Translatable("Milliseconds",
                  "{0} ms")>
    Public Milliseconds As String

    ''' <summary>{0} 1/100s.</summary>
    <Translatable("Centiseconds",
                  "{0} 1/100s")>
    Public Centiseconds As String

    ''' <summary>{0} s.</summary>
    <Translatable("Seconds",
                  "{0} s")>
    Public Seconds As String

    ''' <summary>{0} min.</summary>
    <Translatable("Minutes",
                  "{0} min")>
    Public Minutes As String

    ''' <summary>{0} h.</summary>
    <Translatable("Hours",
                  "{0} h")>
    Public Hours As String


    ''' <summary>{0} Hz.</summary>
    <Translatable("Hertz",
                  "{0} Hz")>
    Public Hertz As String

    ''' <summary>{0} kHz.</summary>
    <Translatable("Kilohertz",
                  "{0} kHz")>
    Public Kilohertz As String

    ''' <summary>{0} MHz.</summary>
    <Translatable("Megahertz",
                  "{0} MHz")>
    Public Megahertz As String

    ''' <summary>{0} GHz.</summary>
    <Translatable("Gigahertz",
                  "{0} GHz")>
    Public Gigahertz As String


    ''' <summary>{0} mm/s.</summary>
    <Translatable("MillimetersPerSecond",
                  "{0} mm/s")>
    Public MillimetersPerSecond As String

    ''' <summary>{0} km/h.</summary>
    <Translatable("KilometersPerHour",
                  "{0} km/h")>
    Public KilometersPerHour As String


    ''' <summary>{0} N.</summary>
    <Translatable("Newtons",
                  "{0} N")>
    Public Newtons As String

    ''' <summary>{0} kN.</summary>
    <Translatable("Kilonewtons",
                  "{0} kN")>
    Public Kilonewtons As String


    ''' <summary>{0} g.</summary>
    <Translatable("Grams",
                  "{0} g")>
    Public Grams As String

    ''' <summary>{0} kg.</summary>
    <Translatable("Kilograms",
                  "{0} kg")>
    Public Kilograms As String


    ''' <summary>{0} cm².</summary>
    <Translatable("Squarecentimeters",
                  "{0} cm²")>
    Public Squarecentimeters As String

    ''' <summary>{0} m².</summary>
    <Translatable("Squaremeters",
                  "{0} m²")>
    Public Squaremeters As String


    ''' <summary>{0} ml.</summary>
    <Translatable("Milliliters",
                  "{0} ml")>
    Public Milliliters As String

    ''' <summary>{0} l.</summary>
    <Translatable("Liters",
                  "{0} l")>
    Public Liters As String

    ''' <summary>{0} cm³.</summary>
    <Translatable("Cubiccentimeters",
                  "{0} cm³")>
    Public Cubiccentimeters As String

    ''' <summary>{0} m³.</summary>
    <Translatable("Cubicmeters",
                  "{0} m³")>
    Public Cubicmeters As String


    ''' <summary>{0} V.</summary>
    <Translatable("Volts",
                  "{0} V")>
    Public Volts As String

    ''' <summary>{0} kV.</summary>
    <Translatable("Kilovolts",
                  "{0} kV")>
    Public Kilovolts As String


    ''' <summary>{0} mA.</summary>
    <Translatable("Milliamperes",
                  "{0} mA")>
    Public Milliamperes As String

    ''' <summary>{0} A.</summary>
    <Translatable("Amperes",
                  "{0} A")>
    Public Amperes As String

    ''' <summary>{0} mAh.</summary>
    <Translatable("MilliAmperehours",
                  "{0} mAh")>
    Public MilliAmperehours As String

    ''' <summary>{0} Ah.</summary>
    <Translatable("Amperehours",
                  "{0} Ah")>
    Public Amperehours As String


    ''' <summary>{0} Ω.</summary>
    <Translatable("Ohm",
                  "{0} Ω")>
    Public Ohm As String

    ''' <summary>{0} kΩ.</summary>
    <Translatable("KiloOhm",
                  "{0} kΩ")>
    Public KiloOhm As String

    ''' <summary>{0} MΩ.</summary>
    <Translatable("MegaOhm",
                  "{0} MΩ")>
    Public MegaOhm As String


    ''' <summary>{0} pF.</summary>
    <Translatable("PicoFarad",
                  "{0} pF")>
    Public PicoFarad As String

    ''' <summary>{0} nF.</summary>
    <Translatable("NanoFarad",
                  "{0} nF")>
    Public NanoFarad As String

    ''' <summary>{0} µF.</summary>
    <Translatable("MicroFarad",
                  "{0} µF")>
    Public MicroFarad As String

    ''' <summary>{0} F.</summary>
    <Translatable("Farad",
                  "{0} F")>
    Public Farad As String


    ''' <summary>{0}VAC.</summary>
    <Translatable("VoltAlternatingCurrent",
                  "{0}VAC")>
    Public VoltAlternatingCurrent As String

    ''' <summary>{0}VDC.</summary>
    <Translatable("VoltDirectCurrent",
                  "{0}VDC")>
    Public VoltDirectCurrent As String


    ''' <summary>The singleton instnace.</summary>
    Public Shared ReadOnly Instance As New UnitTexts

    ''' <summary>Creates a new instance of unit texts.</summary>
    Private Sub New()
        ' Because the constructor is private and only the Shared ReadOnly Instance calls it, this
        ' registration runs once, when UnitTexts is first touched through Instance. The fields
        ' above receive no values inside this class. Any caller passing one of them to
        ' String.Format needs it to contain a {0} placeholder, as every attribute text here does.
        Lingu.Register(LinguInstanceKey, Me, Nothing, Nothing, 1000L)
    End Sub

End Class

End Namespace
