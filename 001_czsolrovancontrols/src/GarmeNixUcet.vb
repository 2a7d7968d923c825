' Lets the user enter a bank account through three numeric boxes taken from the control template:
' prefix, number and bank code. After the template is applied, each box that was found gets its
' own paste handler. Pasted text is first tried as an IBAN, either directly or through
' clsIBAN.DejIBANZCelehoCislaUctu, and if accepted it is stored in Ucet.IBAN. Otherwise it becomes
' the value of the box it was pasted into, when short enough. The paste command is then always
' cancelled, so the raw text never reaches a box.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Imports cz.solrovan.sys
Imports cz.solrovan.common

''' <summary>
''' Uživatelské ovládací prvek pro zadání bankovního účtu
''' </summary>
<TemplatePart(Name:="PART_Cislo", Type:=GetType(GarmeNixNumericBox))> _
<TemplatePart(Name:="PART_Banka", Type:=GetType(GarmeNixNumericBox))> _
<TemplatePart(Name:="PART_Predcisli", Type:=GetType(GarmeNixNumericBox))> _
Public Class GarmeNixUcet
  Inherits System.Windows.Controls.UserControl

#Region "private"

  Private mPredcisli As GarmeNixNumericBox
  Private mCislo As GarmeNixNumericBox
  Private mBanka As GarmeNixNumericBox

#End Region

#Region "Util"

  Shared Sub New()

      ' Makes WPF look up the default style, and so the template holding the PART_ boxes, by this
      ' type rather than by UserControl.
      DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixUcet), New FrameworkPropertyMetadata(GetType(GarmeNixUcet)))

  End Sub

  Public Overrides Sub OnApplyTemplate()

      MyBase.OnApplyTemplate()

      ' CType throws if a part exists but is not a GarmeNixNumericBox; a missing part gives
      ' Nothing, and that box then gets no paste handler.
      Me.mPredcisli = CType(Me.GetTemplateChild("PART_Predcisli"), GarmeNixNumericBox)
      Me.mCislo = CType(Me.GetTemplateChild("PART_Cislo"), GarmeNixNumericBox)
      Me.mBanka = CType(Me.GetTemplateChild("PART_Banka"), GarmeNixNumericBox)

      If Me.mPredcisli IsNot Nothing Then DataObject.AddPastingHandler(mPredcisli, AddressOf mPredcisli_PastingHandler)
      If Me.mCislo IsNot Nothing Then DataObject.AddPastingHandler(mCislo, AddressOf mCislo_PastingHandler)
      If Me.mBanka IsNot Nothing Then DataObject.AddPastingHandler(mBanka, AddressOf mBanka_PastingHandler)

  End Sub

#End Region

#Region "DPs"

  Public Shared ReadOnly UcetProperty As DependencyProperty = _
      DependencyProperty.Register("Ucet", GetType(clsUcet), GetType(GarmeNixUcet))

#End Region

#Region "Metody"

  'pokud přes schránku přišel text, vyzkoušej z celé věty odchytit číslo účtu, nebo IBAN
  Private Function zpracujTextZeSchranky(ByVal text As String) As Boolean

      Try

          ' Text that already passes overIBAN is stored as it is; only otherwise is it converted
          ' and checked again.
          If clsIBAN.overIBAN(text) Then
              Me.Ucet.IBAN = text
              Return True
          End If

          Dim mozny_iban As String = clsIBAN.DejIBANZCelehoCislaUctu(text)
          If clsIBAN.overIBAN(mozny_iban) Then
              Me.Ucet.IBAN = mozny_iban
              Return True
          End If

          Return False

      Catch ex As Exception
          Return False
      End Try

  End Function

#End Region

#Region "Properties"

  <System.ComponentModel.Category("GarmeNix")> _
   <System.ComponentModel.DisplayName("Ucet")> _
  Public Property Ucet() As clsUcet
      Get
          Return CType(Me.GetValue(UcetProperty), clsUcet)
      End Get
      Set(ByVal value As clsUcet)
          Me.SetValue(UcetProperty, value)
      End Set
  End Property

#End Region

  ' zpracování vkládání textu přes ctrl + v

  Private Sub mPredcisli_PastingHandler(ByVal sender As Object, ByVal e As DataObjectPastingEventArgs)
      Dim text_schranky As String = CStr(e.DataObject.GetData(GetType(String)))

      ' If the text is not taken as an IBAN, pasting "1234567" (7 characters, over the limit of 6)
      ' leaves the prefix unchanged.
      If Not Me.zpracujTextZeSchranky(text_schranky) AndAlso text_schranky.Length <= 6 Then
          Try
              mPredcisli.Value = CDec(text_schranky)
          Catch

          End Try
      End If

      ' Cancelling stops the default paste whether or not a value was set.
      e.CancelCommand()
  End Sub

  Private Sub mCislo_PastingHandler(ByVal sender As Object, ByVal e As DataObjectPastingEventArgs)
      Dim text_schranky As String = CStr(e.DataObject.GetData(GetType(String)))

      ' Same fallback as the prefix, with room for 10 characters.
      If Not Me.zpracujTextZeSchranky(text_schranky) AndAlso text_schranky.Length <= 10 Then
          Try
              mCislo.Value = CDec(text_schranky)
          Catch

          End Try
      End If

      e.CancelCommand()
  End Sub

  Private Sub mBanka_PastingHandler(ByVal sender As Object, ByVal e As DataObjectPastingEventArgs)
      Dim text_schranky As String = CStr(e.DataObject.GetData(GetType(String)))

      ' For example, "0800" has 4 characters, so CDec gives 800 as the bank value; text CDec
      ' cannot convert is swallowed by the empty Catch.
      If Not Me.zpracujTextZeSchranky(text_schranky) AndAlso text_schranky.Length <= 4 Then
          Try
              mBanka.Value = CDec(text_schranky)
          Catch

          End Try
      End If

      e.CancelCommand()
  End Sub

End Class
