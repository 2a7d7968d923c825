' Builds the printable form of a summary result and runs its print workflow. A shared helper fills
' database placeholders in SQL text with catalog names, taken from the test catalog list in test
' mode and otherwise partly from current connection settings. ParametryDoHlavicky turns the title
' and the "label: value" lines of PodrobnyPopis into a Section kept in ZacatekDokumentu, and
' documentZAgregaci places that section ahead of TabulkaZAgregaci in a fresh FlowDocument. Tisk
' stores the orientation and font size chosen in a dialog before reading NahledPredTiskem, because
' the preview takes its page size from that orientation; changed choices are then saved back to
' Prehled.
Imports System.Windows
Imports System.Windows.Documents

Partial Public Class clsPrehledVysledek
Inherits cz.solrovan.common.clsViewModelBase


#Region " Promenne "



#End Region 'Promenne

#Region " SQL "

  ''' <summary>
  ''' Each of the four placeholders is replaced wherever it occurs, e.g. "FROM #SKLADY#.dbo.T" gets
  ''' the Sklady catalog name in front of ".dbo.T"; when a lookup finds no catalog, Replace gets
  ''' Nothing and the placeholder is simply removed.
  ''' </summary>
  Public Shared Function VlozNazvyJoinovanychDatabazi(ByVal SQLDotaz As String) As String
    Dim JadroCatalog As String = ""
    Dim HotelCatalog As String = ""
    Dim StravovaniCatalog As String = ""
    Dim SkladyCatalog As String = ""
    Dim Result As String = SQLDotaz

    ' In test mode all four names come from the test catalog list; otherwise System and Stravovani
    ' are read directly from clsPripojeni, while Hotel and Sklady are looked up in the non-test
    ' list.
    If clsJadroISKAM.GetJadro.TestMode Then
      JadroCatalog = DejNazevDatabaze(clsPripojeni.DatabazeEnum.System, True)
      HotelCatalog = DejNazevDatabaze(clsPripojeni.DatabazeEnum.Hotel, True)
      StravovaniCatalog = DejNazevDatabaze(clsPripojeni.DatabazeEnum.Stravovani, True)
      SkladyCatalog = DejNazevDatabaze(clsPripojeni.DatabazeEnum.Sklady, True)
    Else
      JadroCatalog = clsPripojeni.SystemCatalog
      HotelCatalog = DejNazevDatabaze(clsPripojeni.DatabazeEnum.Hotel, False)
      StravovaniCatalog = clsPripojeni.StravovaniCatalog
      SkladyCatalog = DejNazevDatabaze(clsPripojeni.DatabazeEnum.Sklady, False)
    End If

    Result = Result.Replace("#JADRO#", JadroCatalog)
    Result = Result.Replace("#HOTEL#", HotelCatalog)
    Result = Result.Replace("#STRAVOVANI#", StravovaniCatalog)
    Result = Result.Replace("#SKLADY#", SkladyCatalog)
    Return Result
  End Function

  Private Shared Function DejNazevDatabaze(ByVal Pripojeni As clsPripojeni.DatabazeEnum, ByVal TestMode As Boolean) As String
    ' SingleOrDefault returns Nothing when the chosen list has no entry for the database and
    ' throws when it has more than one.
    Dim Catalog As clsPripojeni = colPripojeni.Catalogs(TestMode).SingleOrDefault(Function(c) c.Databaze = Pripojeni)
    If Catalog Is Nothing Then
      Return Nothing
    Else
      Return Catalog.ValueDecoded
    End If
  End Function


#End Region 'SQL

#Region " Vypis Parametru do hlavicky "

  ''' <summary>
  ''' Nothing and DBNull are matched first, so two missing values count as equal and one missing
  ''' value as different; only then are the values compared with the late-bound "=" operator.
  ''' </summary>
  Private Function JsouStejne(ByVal Ob1 As Object, ByVal Ob2 As Object) As Boolean
    If Ob1 Is Nothing AndAlso Ob2 Is Nothing Then
      Return True
    End If
    If Ob1 Is Nothing Xor Ob2 Is Nothing Then
      Return False
    End If

    If IsDBNull(Ob1) AndAlso IsDBNull(Ob2) Then
      Return True
    End If
    If IsDBNull(Ob1) Xor IsDBNull(Ob2) Then
      Return False
    End If

    Return Ob1 = Ob2
  End Function

  Private Sub ParametryDoHlavicky()

    Dim BlocksOfSections As Section = New Section


    If Not String.IsNullOrEmpty(Prehled.Nazev) Then BlocksOfSections.Blocks.Add(NazevPar)

    If TiskniParametry AndAlso Parametry.Count <> 0 Then
      ' A Char taken from vbCrLf is only the carriage return, so each following piece starts with
      ' a line feed that Trim removes; a Nothing description gives one empty line and thus an
      ' empty paragraph.
      Dim Radky() As String = If(PodrobnyPopis Is Nothing, New String() {""}, PodrobnyPopis.Split(New Char() {vbCrLf}))
      For Each Radek As String In Radky
        ' The split is at the first colon and the label keeps it: "Stav: aktivni" becomes plain
        ' "Stav: " followed by bold "aktivni".
        If Radek.Contains(":") Then
          Dim Left As String = Radek.Substring(0, Radek.IndexOf(":") + 1).Trim
          Dim Right As String = Radek.Substring(Radek.IndexOf(":") + 1).Trim
          ' The 20-unit left margin with a -20 text indent gives a hanging indent, so the first
          ' line starts at the edge and wrapped lines are indented.
          Dim Par = New Paragraph With {.Margin = New Thickness(20, 0.0, 0.0, 5.0), .TextIndent = -20.0}
          With Par
            .Inlines.Add(New Run(Left & " "))
            .Inlines.Add(New Bold(New Run(Right)))
          End With
          BlocksOfSections.Blocks.Add(Par)
        Else
          BlocksOfSections.Blocks.Add(New Paragraph(New Run(Radek.Trim)) With {.Margin = New Thickness(0, 0, 0, 0)})
        End If
      Next
    End If

    ZacatekDokumentu = BlocksOfSections

  End Sub


  Public Sub Tisk()
    Dim Url As cz.solrovan.common.clsISKAMURL = cz.solrovan.common.clsISKAMURL.AddURL("Jadro", "NastaveniTiskuDlg")
    Url.AddValue("IDPrehledu", Prehled.ID)
    ' The settings are applied only when the dialog returns arguments and its DialogResult is
    ' true; cancelling changes nothing.
    Dim Args As cz.solrovan.common.IGarmeNixDialog.ZavriOknoEventArgs = clsJadroISKAM.GetJadro.ZobrazOkno(Url, True).IGarmeNixDialogResult
    If Args IsNot Nothing AndAlso Args.DialogResult Then
      Dim ConvFont As New cz.solrovan.common.ConvVelikostPismaToDouble

      Me.mOrientaceStranky = Args.OrientaceStranky
      Me.mVelikostPisma = Args.VelikostPisma

      ' The preview is shown before anything is saved, using the orientation just stored in
      ' mOrientaceStranky.
      clsJadroISKAM.GetJadro.NahledPredTiskem(Me.NahledPredTiskem, cz.solrovan.common.Roos.GRS(550) & " - " & Me.Prehled.Nazev, Me.mOrientaceStranky)

      Dim UlozitPrehled As Boolean = False

      ' Landscape sets TiskNaSirku and portrait clears it. Other values leave it unchanged.
      If Me.mOrientaceStranky = cz.solrovan.common.clsZpracovaniDokumentu.OrientaceStranky.NaSirku And Me.Prehled.TiskNaSirku = False Then
        UlozitPrehled = True
        Me.Prehled.TiskNaSirku = True
      ElseIf Me.mOrientaceStranky = cz.solrovan.common.clsZpracovaniDokumentu.OrientaceStranky.NaVysku And Me.Prehled.TiskNaSirku = True Then
        UlozitPrehled = True
        Me.Prehled.TiskNaSirku = False
      End If


      ' The font size chosen as an enum is converted to a number before it is compared; CShort
      ' rounds that number when it is stored.
      Dim velPisma As Double = ConvFont.Convert(Me.mVelikostPisma, Nothing, Nothing, Nothing)
      If velPisma <> Me.Prehled.VelikostPisma Then
        Me.Prehled.VelikostPisma = CShort(velPisma)
        UlozitPrehled = True
      End If

      ' Orientation and font changes share one flag, so SaveMe runs at most once.
      If UlozitPrehled Then
        Me.Prehled.SaveMe()
      End If

    End If

  End Sub

  Public ReadOnly Property OrientaceStranky() As cz.solrovan.common.clsZpracovaniDokumentu.OrientaceStranky
    Get
      Return Me.mOrientaceStranky
    End Get
  End Property

  Public ReadOnly Property VelikostPisma() As cz.solrovan.common.clsZpracovaniDokumentu.VelikostPisma
    Get
      Return Me.mVelikostPisma
    End Get
  End Property

  ''' <summary>
  ''' Each read builds a new paginated preview from Dokument.
  ''' </summary>
  Public ReadOnly Property NahledPredTiskem() As FixedDocument
    Get
      Dim ConvOS As New cz.solrovan.common.ConvOrientaceStrankyToSize

      Dim FlowDoc As FlowDocument = Me.Dokument
      Dim Ms As System.IO.MemoryStream = New System.IO.MemoryStream

      ' For summaries other than AgregaceSQL the header type keeps its enum default; with
      ' aggregations, counts 0–3 map one to one and any larger count, e.g. 5, uses ctyriAgregace.
      Dim TypZahlavi As cz.solrovan.common.GarmeNixPaginator.definition.TypZahlaviEnum = Nothing
      If (Prehled.TypPrehledu = clsPrehled.TypyPrehledu.AgregaceSQL) Then
        Select Case Prehled.RadkoveAgregace.Count
          Case Is = 0
            TypZahlavi = common.GarmeNixPaginator.definition.TypZahlaviEnum.zadne
          Case Is = 1
            TypZahlavi = common.GarmeNixPaginator.definition.TypZahlaviEnum.jednaAgregace
          Case Is = 2
            TypZahlavi = common.GarmeNixPaginator.definition.TypZahlaviEnum.dveAgregace
          Case Is = 3
            TypZahlavi = common.GarmeNixPaginator.definition.TypZahlaviEnum.triAgregace
          Case Else
            TypZahlavi = common.GarmeNixPaginator.definition.TypZahlaviEnum.ctyriAgregace
        End Select
      End If
      ' Header and footer are 20 units high each and are drawn by the tiskHlavicky and tiskPaticky
      ' callbacks; table headers repeat on every page.
      Dim Def As cz.solrovan.common.GarmeNixPaginator.definition = New common.GarmeNixPaginator.definition With
                         {.PageSize = CType(ConvOS.Convert(Me.mOrientaceStranky, Nothing, Nothing, Nothing), Size),
                          .RepeatTableHeaders = True,
                          .Header = AddressOf tiskHlavicky,
                          .HeaderHeight = 20.0,
                          .FooterHeight = 20.0,
                          .Footer = AddressOf tiskPaticky,
                          .TypZahlavi = TypZahlavi
                          }

      Dim NahledAPaginator As cz.solrovan.common.GarmeNixPaginator = New cz.solrovan.common.GarmeNixPaginator(FlowDoc, Def)
      Dim Nahled As Windows.Documents.FixedDocument

      Control.ForceCursor = False
      Nahled = cz.solrovan.common.clsZpracovaniDokumentu.Nahled(FlowDoc,
                                                          Me.OrientaceStranky,
                                                          NahledAPaginator,
                                                          Ms)
      Return Nahled
    End Get
  End Property

#End Region ' Vypis Parametru do hlavicky

#Region " PREVOD DO DOCUMENTU FLOWDOCUMENT "


  ''' <summary>
  ''' Columns sized to cells or to header are converted to Auto like auto columns.
  ''' </summary>
  Private Shared Function DataGridLength2GridLength(ByVal DGL As System.Windows.Controls.DataGridLength) As Windows.GridLength
    ' Star columns keep their weight (2* stays 2*) and fixed widths become the same number of
    ' pixels, e.g. 120 stays 120.
    If DGL.IsAuto OrElse DGL.IsSizeToCells OrElse DGL.IsSizeToHeader Then
      Return New Windows.GridLength(DGL.Value, Windows.GridUnitType.Auto)
    ElseIf DGL.IsStar Then
      Return New Windows.GridLength(DGL.Value, Windows.GridUnitType.Star)
    Else
      Return New Windows.GridLength(DGL.Value)
    End If
  End Function

  Private Function documentZAgregaci() As FlowDocument
    Dim FlowDocument As FlowDocument = cz.solrovan.common.clsZpracovaniDokumentu.DejFlowDocument(Me.VelikostPisma)

    If ZacatekDokumentu IsNot Nothing Then
      ' A WPF block can belong to only one collection, so the section is first detached from any
      ' earlier parent; this lets the same section be placed into a newly built document again.
      If ZacatekDokumentu.SiblingBlocks IsNot Nothing Then ZacatekDokumentu.SiblingBlocks.Remove(ZacatekDokumentu)
      FlowDocument.Blocks.Add(ZacatekDokumentu)
    End If
    FlowDocument.Blocks.Add(TabulkaZAgregaci)


    Return FlowDocument
  End Function

#End Region 'PREVOD DO DOCUMENTU FLOWDOCUMENT

End Class
