' Keeps a nullable date (Datum), a time value (Cas) and a combined date-and-time value
' (SelectedDateTime) in step through dependency property callbacks, and clamps the date to a
' display range. A change to SelectedDateTime copies its day into Datum and its full value into
' Cas. A change to Datum or Cas rebuilds SelectedDateTime from Datum's day and Cas's time of day.
' ObsahujeDatum follows whether Datum is set, and flipping it fills or clears the values. Each
' callback writes only when the target differs, and that is what ends the chains of nested
' callbacks these writes start.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel

#Region "Tridy"

''' <summary>
''' Zakladni control pro editaci CasaDny
''' </summary>
''' <remarks>Pouziti DatumCas pro interni ukladani vychozi hodnoty</remarks>
<TemplatePart(Name:="PART_PopupKalendar", type:=GetType(Popup))>
Public Class GarmeNixDateTimePicker : Inherits UserControl
   ''' <summary>
   ''' When set outside time mode, an empty Datum is refilled with today in Datum_Changed, even
   ''' right after it was cleared.
   ''' </summary>
   Public Property PouzitDnesekJakoVychozi As Boolean
      Get
         Return GetValue(PouzitDnesekJakoVychoziProperty)
      End Get
      Set(value As Boolean)
         SetValue(PouzitDnesekJakoVychoziProperty, value)
      End Set
   End Property
   Public Shared ReadOnly PouzitDnesekJakoVychoziProperty As DependencyProperty = _
                 DependencyProperty.Register("PouzitDnesekJakoVychozi", GetType(Boolean), GetType(GarmeNixDateTimePicker), New FrameworkPropertyMetadata(False))

   <Category("GarmeNix Valvivio")>
   Public Property SelectedDateTime As Nullable(Of Date)
      Get
         Return GetValue(SelectedDateTimeProperty)
      End Get
      Set(value As Nullable(Of Date))
         SetValue(SelectedDateTimeProperty, value)
      End Set
   End Property
   ''' <summary>
   ''' The default Now is evaluated once, when the shared fields are initialised, so every instance
   ''' starts with that same moment. No callback runs for a default; the same holds for Datum and
   ''' Cas.
   ''' </summary>
   Public Shared ReadOnly SelectedDateTimeProperty As DependencyProperty = _
          DependencyProperty.Register("SelectedDateTime", GetType(Nullable(Of Date)), GetType(GarmeNixDateTimePicker),
          New FrameworkPropertyMetadata(Now, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf DatumCas_Changed)))

   <Category("GarmeNix Valvivio")>
   Public Property ZobrazitZatrzitko As Boolean
      Get
         Return GetValue(ZobrazitZatrzitkoProperty)
      End Get
      Set(value As Boolean)
         SetValue(ZobrazitZatrzitkoProperty, value)
      End Set
   End Property
   Public Shared ReadOnly ZobrazitZatrzitkoProperty As DependencyProperty = _
                 DependencyProperty.Register("ZobrazitZatrzitko", GetType(Boolean), GetType(GarmeNixDateTimePicker),
                                                                         New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))


   <Category("GarmeNix Valvivio")>
   Public Property ObsahujeDatum As Boolean
      Get
         Return GetValue(ObsahujeDatumProperty)
      End Get
      Set(value As Boolean)
         SetValue(ObsahujeDatumProperty, value)
      End Set
   End Property
   ''' <summary>
   ''' Datum_Changed writes this to mirror whether Datum has a value. Setting it directly runs
   ''' ObsahujeDatum_HasChanged, which fills or clears the values.
   ''' </summary>
   Public Shared ReadOnly ObsahujeDatumProperty As DependencyProperty = _
          DependencyProperty.Register("ObsahujeDatum", GetType(Boolean), GetType(GarmeNixDateTimePicker),
          New FrameworkPropertyMetadata(False, New PropertyChangedCallback(AddressOf ObsahujeDatum_HasChanged)))

   <Category("GarmeNix Valvivio")>
   Public Property NastavDataTlacika As ObjectModel.ObservableCollection(Of Date)
      Get
         Return GetValue(NastavDataTlacikaProperty)
      End Get
      Set(value As ObjectModel.ObservableCollection(Of Date))
         SetValue(NastavDataTlacikaProperty, value)
      End Set
   End Property
   ''' <summary>
   ''' The default collection in the metadata is a single shared instance, so the constructor gives
   ''' every control its own.
   ''' </summary>
   Public Shared ReadOnly NastavDataTlacikaProperty As DependencyProperty = _
          DependencyProperty.Register("NastavDataTlacika", GetType(ObjectModel.ObservableCollection(Of Date)), GetType(GarmeNixDateTimePicker),
          New FrameworkPropertyMetadata(New ObjectModel.ObservableCollection(Of Date)))

   <Category("GarmeNix Valvivio")>
   Public Property ZobrazovatCas As Boolean
      Get
         Return GetValue(ZobrazovatCasProperty)
      End Get
      Set(value As Boolean)
         SetValue(ZobrazovatCasProperty, value)
      End Set
   End Property
   Public Shared ReadOnly ZobrazovatCasProperty As DependencyProperty = _
          DependencyProperty.Register("ZobrazovatCas", GetType(Boolean), GetType(GarmeNixDateTimePicker), New FrameworkPropertyMetadata(False))


   ''' <summary>
   ''' DisplayDateStart and DisplayDateEnd bound Datum in Datum_Changed: a date outside the range is
   ''' moved to the nearer bound.
   ''' </summary>
   <Category("GarmeNix Valvivio")>
   Public Property DisplayDateStart As Date
      Get
         Return GetValue(DisplayDateStartProperty)
      End Get
      Set(value As Date)
         SetValue(DisplayDateStartProperty, value)
      End Set
   End Property
   Public Shared ReadOnly DisplayDateStartProperty As DependencyProperty = _
          DependencyProperty.Register("DisplayDateStart", GetType(Date), GetType(GarmeNixDateTimePicker), New FrameworkPropertyMetadata(New Date(1900, 1, 1)))

   <Category("GarmeNix Valvivio")>
   Public Property DisplayDateEnd As Date
      Get
         Return GetValue(DisplayDateEndProperty)
      End Get
      Set(value As Date)
         SetValue(DisplayDateEndProperty, value)
      End Set
   End Property
   Public Shared ReadOnly DisplayDateEndProperty As DependencyProperty = _
          DependencyProperty.Register("DisplayDateEnd", GetType(Date), GetType(GarmeNixDateTimePicker), New FrameworkPropertyMetadata(New Date(2100, 1, 1)))

   <Category("GarmeNix Valvivio")>
   Public Property Datum As Nullable(Of Date)
      Get
         Return GetValue(DatumProperty)
      End Get
      Set(value As Nullable(Of Date))
         SetValue(DatumProperty, value)
      End Set
   End Property
   Public Shared ReadOnly DatumProperty As DependencyProperty = _
          DependencyProperty.Register("Datum", GetType(Nullable(Of Date)), GetType(GarmeNixDateTimePicker),
       New FrameworkPropertyMetadata(Now, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf Datum_Changed)))

   <Category("GarmeNix Valvivio")>
   Public Property Cas As Date
      Get
         Return GetValue(CasProperty)
      End Get
      Set(value As Date)
         SetValue(CasProperty, value)
      End Set
   End Property
   ''' <summary>
   ''' Only Cas's time of day goes into SelectedDateTime. Its date part is whatever DatumCas_Changed
   ''' last copied into it.
   ''' </summary>
   Public Shared ReadOnly CasProperty As DependencyProperty = _
          DependencyProperty.Register("Cas", GetType(Date), GetType(GarmeNixDateTimePicker),
          New FrameworkPropertyMetadata(Now, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf Cas_Changed)))


   Shared Sub New()
      DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixDateTimePicker), New FrameworkPropertyMetadata(GetType(GarmeNixDateTimePicker)))
   End Sub

   ''' <summary>
   ''' SetCurrentValue leaves the value source unchanged, so a binding or a value set in markup
   ''' still replaces this collection.
   ''' </summary>
   Public Sub New()
      ' Each instance starts with its own collection instead of the shared default.
      SetCurrentValue(NastavDataTlacikaProperty, New ObjectModel.ObservableCollection(Of Date))
   End Sub

   Private mPopupKalendar As Popup

   Public Overrides Sub OnApplyTemplate()
      MyBase.OnApplyTemplate()

      ' This is Nothing when the applied template has no popup of that name; Datum_Changed checks
      ' for that before closing it.
      mPopupKalendar = GetTemplateChild("PART_PopupKalendar")
   End Sub

   ''' <summary>
   ''' Example: a SelectedDateTime of 14:30 on day D sets Datum to D at midnight when Datum was
   ''' empty or held anything else, then sets Cas to D 14:30. The nested Datum_Changed and
   ''' Cas_Changed then find SelectedDateTime already matching and write nothing back to it.
   ''' </summary>
   Private Shared Sub DatumCas_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      Dim DTP As GarmeNixDateTimePicker = CType(d, GarmeNixDateTimePicker)

      If (Not DTP.Datum Is Nothing AndAlso Not DTP.SelectedDateTime Is Nothing AndAlso DTP.Datum.Value <> DTP.SelectedDateTime.Value.Date) OrElse
         (DTP.Datum Is Nothing AndAlso Not DTP.SelectedDateTime Is Nothing) Then
         DTP.Datum = DTP.SelectedDateTime.Value.Date
      ElseIf DTP.SelectedDateTime Is Nothing Then
         DTP.Datum = Nothing
      End If

      If Not DTP.SelectedDateTime Is Nothing AndAlso DTP.Cas <> DTP.SelectedDateTime.Value Then
         DTP.Cas = DTP.SelectedDateTime.Value
      End If
   End Sub

   Private Shared Sub Datum_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      Dim DTP As GarmeNixDateTimePicker = CType(d, GarmeNixDateTimePicker)

      ' If this flips True to False, ObsahujeDatum_HasChanged clears SelectedDateTime before the
      ' code below reads it. After a clear, the time branch therefore sees both values empty and
      ' writes nothing.
      DTP.ObsahujeDatum = Not DTP.Datum Is Nothing

      If DTP.ObsahujeDatum Then
         'kontrola meze
         If DTP.DisplayDateEnd < DTP.DisplayDateStart Then
            Exit Sub
         ElseIf DTP.Datum > DTP.DisplayDateEnd Then
            DTP.Datum = DTP.DisplayDateEnd
            Exit Sub
         ElseIf DTP.Datum < DTP.DisplayDateStart Then
            DTP.Datum = DTP.DisplayDateStart
            Exit Sub
         End If
      End If
      If DTP.ZobrazovatCas Then
         Dim TimeToSet As Date
         If DTP.ObsahujeDatum AndAlso DTP.SelectedDateTime.HasValue AndAlso DTP.SelectedDateTime.Value.Date = DTP.Datum.Value.Date Then
            ' SelectedDateTime already lies on this day, so its time is kept.
            TimeToSet = DTP.SelectedDateTime.Value
         ElseIf DTP.ObsahujeDatum Then
            ' Example: Datum on day D and Cas at 09:15:30 give D 09:15:30.
            TimeToSet = New Date(DTP.Datum.Value.Year, DTP.Datum.Value.Month, DTP.Datum.Value.Day,
                                DTP.Cas.Hour, DTP.Cas.Minute, DTP.Cas.Second, DTP.Cas.Millisecond)
         Else
            ' With no date the day is today, but the write below happens only if SelectedDateTime
            ' already holds a value.
            TimeToSet = New Date(Today.Year, Today.Month, Today.Day,
                                DTP.Cas.Hour, DTP.Cas.Minute, DTP.Cas.Second, DTP.Cas.Millisecond)
         End If

         ' An empty SelectedDateTime is filled here only when a date is present, so clearing the
         ' value is not undone.
         If (DTP.ObsahujeDatum AndAlso Not DTP.SelectedDateTime.HasValue) OrElse
            (DTP.SelectedDateTime.HasValue AndAlso DTP.SelectedDateTime.Value <> TimeToSet) Then
            ' This runs DatumCas_Changed, which copies the full value into Cas and may reset Datum
            ' to midnight of the same day.
            DTP.SelectedDateTime = TimeToSet
         End If
      Else
         If DTP.ObsahujeDatum Then
            ' Outside time mode the date keeps only its day, and SelectedDateTime is not written.
            ' The nested call sees the same value and stops.
            DTP.Datum = New Date(DTP.Datum.Value.Year, DTP.Datum.Value.Month, DTP.Datum.Value.Day)
         ElseIf DTP.PouzitDnesekJakoVychozi Then
            DTP.Datum = Today
         End If

         ' Picking a date in date-only mode closes the calendar popup.
         If Not DTP.mPopupKalendar Is Nothing AndAlso DTP.mPopupKalendar.IsOpen Then DTP.mPopupKalendar.IsOpen = False
      End If
   End Sub

   ''' <summary>
   ''' A non-empty SelectedDateTime is updated whatever ZobrazovatCas is. The resulting
   ''' DatumCas_Changed copies the built value into Cas, and the next Cas_Changed rebuilds the same
   ''' value and stops.
   ''' </summary>
   Private Shared Sub Cas_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      Dim DTP As GarmeNixDateTimePicker = CType(d, GarmeNixDateTimePicker)

      Dim TimeToSet As Date
      If Not DTP.Datum Is Nothing Then
         TimeToSet = New Date(DTP.Datum.Value.Year, DTP.Datum.Value.Month, DTP.Datum.Value.Day,
                             DTP.Cas.Hour, DTP.Cas.Minute, DTP.Cas.Second, DTP.Cas.Millisecond)
      Else
         TimeToSet = New Date(Today.Year, Today.Month, Today.Day,
                             DTP.Cas.Hour, DTP.Cas.Minute, DTP.Cas.Second, DTP.Cas.Millisecond)
      End If

      ' In time mode an empty SelectedDateTime is filled with the picked time.
      If (DTP.ZobrazovatCas AndAlso Not DTP.SelectedDateTime.HasValue) OrElse
         (DTP.SelectedDateTime.HasValue AndAlso TimeToSet <> DTP.SelectedDateTime.Value) Then
         DTP.SelectedDateTime = TimeToSet
      End If
   End Sub

   ''' <summary>
   ''' This acts only on a real flip. Switching on with no Datum fills the current moment in time
   ''' mode, which reaches Datum through DatumCas_Changed, or today otherwise. When Datum_Changed
   ''' sets the flag, Datum already has a value, so nothing is filled.
   ''' </summary>
   Private Shared Sub ObsahujeDatum_HasChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
      Dim DTP As GarmeNixDateTimePicker = CType(d, GarmeNixDateTimePicker)

      'februar 2022 implementace nastaveni vychoziho neuzavreneho konstruktu pro pripad ze je volena moznost 
      If e.NewValue AndAlso Not e.OldValue AndAlso Not DTP.Datum.HasValue AndAlso Not DTP.Datum.HasValue Then
         If DTP.ZobrazovatCas Then
            DTP.SelectedDateTime = Now()
         Else
            DTP.Datum = Today()
         End If
      ElseIf e.OldValue And Not e.NewValue Then
         DTP.SelectedDateTime = Nothing
         DTP.Datum = Nothing
      End If
   End Sub

   Private Sub GarmeNixDateTimePicker_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
   End Sub
End Class
#End Region
