' WPF binding converters that turn bound values into display values, such as a screen rectangle,
' an icon, a text brush, corner radii, a menu width or a hotkey label like Ctrl+3. Each one is
' one-way, because every ConvertBack returns Nothing, so bindings that use them should not write
' back. Several converters catch conversion errors and fall back to a fixed default rather than
' fail the binding. The hotkey converters number items by their 1-based position in a bound
' collection, so labels stop at Ctrl+9.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Globalization
Imports cz.solrovan.common
Public Class PlacementRectangleConverter
  Implements System.Windows.Data.IValueConverter
#Region " IValueConverter Members "

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return Nothing
  End Function

  ''' <summary>
  ''' Builds a screen-space rectangle from the bound Border. It starts at the border's left edge at
  ''' the top of the screen, reaches down to the border's bottom edge, and has a fixed width of
  ''' 10000. PointToScreen needs the border to be shown in a window, and a value that is not a
  ''' Border makes the cast throw.
  ''' </summary>
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing Then
      Dim br As Border = CType(value, Border)
      Dim relativTo As New Point(0, 0)
      Dim realToScreen As Point = br.PointToScreen(relativTo)
      ' Example: a border at screen (200, 50) with ActualHeight 30 gives Rect(200, 0, 10000, 80).
      Return New Rect(realToScreen.X, 0, 10000, realToScreen.Y + br.ActualHeight)
    Else
      Return Nothing
    End If

  End Function

#End Region
End Class

Public Class PripojeniIkonaConverter
  Implements System.Windows.Data.IValueConverter
  ''' <summary>
  ''' Loaded on the first conversion and shared by all instances, so the XAML dictionary is read
  ''' only once.
  ''' </summary>
  Private Shared mRD As System.Windows.ResourceDictionary
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' Relies on implicit conversion of the bound value to the States enum.
    Dim stav As clsSQLDatabase.States = value

    If PripojeniIkonaConverter.mRD Is Nothing Then
      PripojeniIkonaConverter.mRD = New System.Windows.ResourceDictionary
      PripojeniIkonaConverter.mRD.Source = New Uri("/iskam;Component/ResourceDictionaries/rdHodinyBar.xaml", UriKind.Relative)
    End If
    ' Only Connected maps to the connected icon, and every other state shows the disconnected one.
    Select Case stav
      Case clsSQLDatabase.States.Connected
        Return PripojeniIkonaConverter.mRD.Item("rdHodinyBar_Pripojeno")
      Case Else
        Return PripojeniIkonaConverter.mRD.Item("rdHodinyBar_Nepripojeno")
    End Select
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return Nothing
  End Function

End Class


Public Class BarvaPismaConverter
  Implements System.Windows.Data.IValueConverter
  ''' <summary>
  ''' Picks black or white text for a background brush. It weights the colour channels as 0.3 R,
  ''' 0.59 G and 0.11 B and inverts the result to a darkness value from 0 to 1. Example: white gives
  ''' darkness 0 and black text, while pure blue (0,0,255) gives 1 - 28.05/255 ≈ 0.89 and white
  ''' text. Non-solid brushes and null fall back to black.
  ''' </summary>
  Public Function BarvaPisma(ByVal BarvaPozadi As Brush) As Brush
    Dim barvaSolid As SolidColorBrush = TryCast(BarvaPozadi, SolidColorBrush)
    If barvaSolid IsNot Nothing Then
      Dim grayShade As Double = (1 - (((0.3 * barvaSolid.Color.R) + (0.59 * barvaSolid.Color.G) + (0.11 * barvaSolid.Color.B)) / 255))
      If grayShade < 0.5 Then
        Return Brushes.Black
      Else
        Return Brushes.White
      End If
    Else
      Return Brushes.Black
    End If
  End Function

  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    Return BarvaPisma(TryCast(value, Brush))
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return Nothing
  End Function
End Class

Public Class BarvaPismaPodmenuConverter
  Implements System.Windows.Data.IValueConverter

  ''' <summary>
  ''' Treats the value as a Boolean flag: True gives white, and False or null gives black. A value
  ''' that cannot become a Boolean throws inside the Try and also gives black.
  ''' </summary>
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    Try
      If value IsNot Nothing Then
        If value Then
          Return Brushes.White
        Else
          Return Brushes.Black
        End If

      End If

    Catch
      Return Brushes.Black
    End Try
    Return Brushes.Black
  End Function


  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return Nothing
  End Function
End Class

Public Class CornerRadiusTopRightConverter
  Implements System.Windows.Data.IValueConverter

  ''' <summary>
  ''' CornerRadius takes top-left, top-right, bottom-right and bottom-left in that order, so values
  ''' above 180 also round the top-right corner. Smaller or null values round only the bottom two,
  ''' and a non-numeric value makes CDbl throw.
  ''' </summary>
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If value IsNot Nothing Then
      If CDbl(value) > 180 Then
        Return New System.Windows.CornerRadius(0, 15, 15, 15)
      End If
    End If
    Return New System.Windows.CornerRadius(0, 0, 15, 15)
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return Nothing
  End Function
End Class

Public Class SirkaMenuConverter
  Implements System.Windows.Data.IMultiValueConverter

  ''' <summary>
  ''' Subtracts the two other sizes and a 40 margin from the total, for example 1000 - 200 - 100 -
  ''' 40 = 660. A negative result is replaced by 640. Values that fail to convert stay at 0, so if
  ''' the first value fails, the result is 640. Any input other than exactly three values returns
  ''' Nothing.
  ''' </summary>
  Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
    Dim vysledek As Double
    Dim dbCelkem As Double
    Dim dbOstatni As Double
    Dim dbOstatni2 As Double
    If values IsNot Nothing AndAlso values.Length = 3 Then
      Try
        dbCelkem = values(0)
        dbOstatni = values(1)
        dbOstatni2 = values(2)
      Catch ex As Exception

      End Try

      vysledek = dbCelkem - dbOstatni - dbOstatni2 - 40
      Return CDbl(IIf(vysledek < 0, 640, vysledek))
    End If

  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
    Return Nothing
  End Function
End Class

Public Class HotKeyConverter
  Implements System.Windows.Data.IMultiValueConverter
  Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
    ' Labels an item Ctrl+N from its 1-based position in the list view. IndexOf returns -1 for an
    ' absent item, which becomes 0 and is rejected, and items past the ninth get an empty string.
    If values IsNot Nothing AndAlso values.Length = 2 Then
      ' An unset first source returns early, before the cast to ListCollectionView could fail.
      If values(0) Is DependencyProperty.UnsetValue Then Return ""
      Dim iskamUrlList As System.Windows.Data.ListCollectionView = values(0)
      Dim iskamURL As clsISKAMURL = values(1)
      If iskamUrlList IsNot Nothing AndAlso iskamURL IsNot Nothing Then
        Dim indexWithHotKey As Integer = iskamUrlList.IndexOf(iskamURL) + 1
        If indexWithHotKey > 0 AndAlso indexWithHotKey < 10 Then Return "Ctrl+" & indexWithHotKey
      End If
    End If
    Return ""

  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
    Return Nothing
  End Function
End Class

Public Class HotKey2Converter
  Implements System.Windows.Data.IMultiValueConverter
  ''' <summary>
  ''' Works like HotKeyConverter, but numbering is shifted by the offset in values(0): with offset
  ''' 3, the item at index 2 gets Ctrl+6. Contains guards against the -1 index of a missing item,
  ''' and any cast failure returns an empty string.
  ''' </summary>
  Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
    Try
      If values IsNot Nothing AndAlso values.Length = 3 Then
        Dim offset As Integer = values(0)
        Dim iskamResults As System.Collections.ObjectModel.ObservableCollection(Of clsResultSet) = values(1)
        Dim iskamResult As clsResultSet = values(2)
        If iskamResults IsNot Nothing AndAlso iskamResult IsNot Nothing Then
          Dim indexWithHotKey As Integer = iskamResults.IndexOf(iskamResult) + 1 + offset
          If iskamResults.Contains(iskamResult) AndAlso indexWithHotKey < 10 Then Return "Ctrl+" & indexWithHotKey
        End If
      End If
      Return ""

    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
    Return Nothing
  End Function
End Class
