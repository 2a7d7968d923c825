' WPF value converters turn integers, dates, booleans and colour integers into display strings,
' brushes, doubles or checkbox states, and several also convert back. Each class hands its forward
' and optional backward function to the ConvFunction base. Classes whose conversion reads their
' own properties pass Nothing to the base constructor and assign Funct or FunctBack afterwards.
' Most conversions catch failures and return a fixed fallback: an empty string, black, Today or
' FalseBrush.
Imports System.Windows

Public Class Conv0IntToString
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf NullableIntToString)
    End Sub
    ''' <summary>
    ''' A null value becomes an empty string rather than Nothing; any other value is shown with its
    ''' own ToString.
    ''' </summary>
    Private Shared Function NullableIntToString(ByVal Value As Object) As Object
        If Value Is Nothing Then
            Return ""
        Else
            Return Value.ToString()
        End If
    End Function
End Class

Public Class Conv0ToNothing
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf NothingMistoNula)
    End Sub
    ''' <summary>
    ''' Both null and a value equal to zero come back as Nothing; every other value passes through
    ''' unchanged.
    ''' </summary>
    Private Shared Function NothingMistoNula(ByVal Value As Object) As Object
        If Value Is Nothing Or Value = 0 Then
            Return Nothing
        Else
            Return Value
        End If
    End Function
End Class

Public Class ConvBooleanToBrush
    Inherits ConvFunction
    Public Property TrueBrush As Media.Brush
    Public Property FalseBrush As Media.Brush
    Public Property TrueAndFalseBrushArray As Media.Brush()
    Public Sub New()
        MyBase.New(Nothing)
        ' The lambda reads the instance's brush properties, so it is assigned after the base
        ' constructor has run instead of being passed to it.
        Funct = Function(x As Object) GetBrush(x)
    End Sub
    Private Function GetBrush(x As Boolean) As Media.Brush
        ' A two-element array takes priority over TrueBrush and FalseBrush: index 0 is used for
        ' True and index 1 for False.
        If TrueAndFalseBrushArray IsNot Nothing AndAlso TrueAndFalseBrushArray.Length >= 2 Then
            Return TrueAndFalseBrushArray(IIf(x, 0, 1))
        Else
            If x Then Return TrueBrush Else Return FalseBrush
        End If
    End Function
End Class


Public Class JeVybraneDatumBackgroundConverter
    Inherits ConvFunction
    Public Property TrueBrush As Media.Brush = Media.Brushes.White
    Public Property FalseBrush As Media.Brush = Media.Brushes.Black
    Public Property VybraneDatum As DateConstant
    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf JeVybraneDatum
    End Sub

    ''' <summary>
    ''' Only the date part of x is compared, so any time on the selected day gives TrueBrush. A
    ''' missing VybraneDatum or a value that cannot be converted to a date gives FalseBrush.
    ''' </summary>
    Public Function JeVybraneDatum(x As Object) As Media.Brush
        Try
            If VybraneDatum Is Nothing Then Return FalseBrush
            Dim da = CDate(x)
            If da.Date = VybraneDatum.Value Then
                Return TrueBrush
            Else
                Return FalseBrush
            End If
        Catch ex As Exception
            Return FalseBrush
        End Try
    End Function
End Class
''' <summary>
''' The constructor is protected, so a date value comes only from subclasses, and it cannot be
''' changed after construction.
''' </summary>
Public MustInherit Class DateConstant
    Private mValue As Date
    Protected Sub New(Value As Date)
        mValue = Value
    End Sub
    Public ReadOnly Property Value As Date
        Get
            Return mValue
        End Get
    End Property
End Class

Public Class ConvBooleanToDouble
    Inherits ConvFunction
    Public Property TrueValue As Double = 1.0
    Public Property FalseValue As Double = 0.0

    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf Conv
    End Sub
    Private Function Conv(x As Boolean) As Double
        Return If(x, TrueValue, FalseValue)
    End Function

End Class
Public Class ConvAddTexts
    Inherits ConvFunction
    Public Property Pred As String = ""
    Public Property Za As String = ""

    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf PridejTexty
    End Sub
    ''' <summary>
    ''' CStr of Nothing concatenates as an empty string, so a null value yields just Pred followed
    ''' by Za.
    ''' </summary>
    Private Function PridejTexty(ByVal Hodnota As Object) As String
        Return Pred & CStr(Hodnota) & Za
    End Function
End Class

Public Class ConvDateToCheckBox
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf DateToCheckBox, AddressOf DateFromCheckBox)
    End Sub
    ''' <summary>
    ''' A missing date, or one equal to Date's default value, leaves the box unchecked. Any real
    ''' date checks it.
    ''' </summary>
    Private Shared Function DateToCheckBox(ByVal o As Object) As Boolean
        If o Is Nothing Then Return False
        If TypeOf (o) Is DateTime AndAlso CDate(o) = Nothing Then Return False
        If TypeOf (o) Is Nullable(Of DateTime) AndAlso (Not DirectCast(o, Nullable(Of DateTime)).HasValue _
            OrElse DirectCast(o, Nullable(Of DateTime)).Value = Nothing) Then Return False
        Return True
    End Function
    Private Shared Function DateFromCheckBox(ByVal o As Boolean) As Object
        ' Checking the box stores the current date and time; unchecking it stores Nothing.
        Return IIf(o, Date.Now, Nothing)
    End Function


End Class

Public Class ConvARGBInteger
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf PrevedNaBarvu, AddressOf PrevedZBarvy)
    End Sub

    Private Shared Function PrevedNaBarvu(ByVal value As Object) As Media.SolidColorBrush
        Try
            ' The integer is read as packed ARGB. A value that cannot be read this way gives a
            ' black brush.
            Dim c = System.Drawing.Color.FromArgb(value)
            Return New Media.SolidColorBrush(Media.Color.FromArgb(c.A, c.R, c.G, c.B))
        Catch ex As Exception
            Return New Media.SolidColorBrush(Media.Colors.Black)
        End Try
    End Function

    Private Shared Function PrevedZBarvy(ByVal Barva As Media.SolidColorBrush) As Integer
        Try
            ' The brush is rebuilt from R, G and B only, which sets alpha to 255. A translucent
            ' brush therefore comes back as an opaque integer.
            Dim c = System.Drawing.Color.FromArgb(Barva.Color.R, Barva.Color.G, Barva.Color.B)
            Return c.ToArgb
        Catch
            Return 0
        End Try
    End Function

End Class
Public Class ConvBrushInteger
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf PrevedNaBarvu, AddressOf PrevedZBarvy)
    End Sub
    Private Shared Function PrevedNaBarvu(ByVal Barva As Object) As Media.SolidColorBrush
        Try
            ' The integer is unpacked as 0xRRGGBB, lowest byte first. For 1193046 (0x123456): blue
            ' = 86, the remainder is 4660; green = 52, the remainder is 18; red = 18. A negative
            ' value or one above 0xFFFFFF makes CByte fail, which returns black.
            Dim Current As Integer = Barva
            Dim Modr, Zelen, Cerven As Byte ' Barevné složky
            Modr = CByte(Current Mod 256)
            Current = Current \ 256
            Zelen = CByte(Current Mod 256)
            Current = Current \ 256
            Cerven = CByte(Current)
            Dim cl = Media.Color.FromRgb(Cerven, Zelen, Modr)
            Return New Media.SolidColorBrush(cl)
        Catch ex As Exception
            Return Media.Brushes.Black
        End Try
    End Function

    Private Shared Function PrevedZBarvy(ByVal Barva As Media.SolidColorBrush) As Integer
        Try
            ' This packs the colour back as R*65536 + G*256 + B and ignores alpha, so it is the
            ' inverse of PrevedNaBarvu for values from 0 to 0xFFFFFF.
            Return Barva.Color.R * 256 * 256 + Barva.Color.G * 256 + Barva.Color.B
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    
End Class
Public Class ConvDatumACas
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(Function(o As Object)
                       Try
                           ' A value that is neither a date nor null fails the cast and shows as
                           ' empty. Dates are shown with no leading zeros on day, month or hour,
                           ' on a 24-hour clock.
                           Dim d = DirectCast(o, DateTime?)
                           If d IsNot Nothing Then
                               Return d.Value.ToString("d.M.yyyy H:mm")
                           Else
                               Return ""
                           End If
                       Catch ex As Exception
                           Return ""
                       End Try
                   End Function)
    End Sub
End Class
Public Class ConvDatumBezCasu
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(Function(o As Object)
                       Try
                           ' This uses the same handling as ConvDatumACas but leaves out the time.
                           Dim d = DirectCast(o, DateTime?)
                           If d IsNot Nothing Then
                               Return d.Value.ToString("d.M.yyyy")
                           Else
                               Return ""
                           End If
                       Catch ex As Exception
                           Return ""
                       End Try
                   End Function)
    End Sub
End Class
Public Class ConvDateOffset
    Inherits ConvFunction
    Public Property DaysOffset As Integer = 0
    Public Sub New()
        MyBase.New(Nothing, Nothing)
        Funct = AddressOf PosunDatum
        FunctBack = AddressOf PosunDatumZpet
    End Sub
    ''' <summary>
    ''' The forward conversion adds DaysOffset and the backward one subtracts it, so a round trip
    ''' returns the original date. With DaysOffset 7, a value moves a week later on display and back
    ''' on save. Input that is not a date becomes Today.
    ''' </summary>
    Public Function PosunDatum(ByVal Datum As Object) As Date
        Try
            Return CDate(Datum).AddDays(DaysOffset)
        Catch ex As Exception
            Return Today
        End Try
    End Function
    Public Function PosunDatumZpet(ByVal Datum As Object) As Date
        Try
            Return CDate(Datum).AddDays(-DaysOffset)
        Catch ex As Exception
            Return Today
        End Try
    End Function
End Class
