' Represents one row of the Smeny table, an exchange from MenaZdroj to MenaCil. Its ID columns are
' exposed as objects looked up in shared collections. Load settings come from GetLoadParams, and
' UpravLoadParams then narrows the initial load to the current terminal's latest rows under the
' LargeOnDemandUpdateIfPossible load type. DejDoklad builds a printable FlowDocument with two
' copies from the row and the parameters in clsParametr.Jadro, and Tisk prints it. DejStornoSmeny
' leaves the reversal to systemdb.
Option Strict Off
Option Explicit On

Imports System.Windows.Documents

Public Class clsSmena
    Inherits cz.solrovan.common.DataRowBasedObject

    ''' <summary>
    ''' Calls the base version first, and GetLoadParams runs it last, so its values win. The initial
    ''' load becomes the 10 newest rows by Zadano for the terminal of
    ''' clsJadroISKAM.GetJadro.Terminal, instead of the TOP 0 query that loads none. The terminal ID
    ''' goes into the SQL text through clsSQLDatabase.NotNull.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 10 * FROM Smeny WHERE IDTerminaly=" & cz.solrovan.common.clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.Terminal.ID) & " ORDER BY Zadano DESC"
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Smeny WHERE 1=1"
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' A new row shows fixed text. A saved row shows the client name if there is one, then
            ' the amounts with currency codes and the entry time. For example, with no client, 100
            ' received in currency X and 2500 paid in currency Y give "100 X => 2500 Y | "
            ' followed by Zadano.
            If Me.IsNew Then
                Return "Nová směna"
            Else
                Return If(Klient IsNot Nothing, Klient.CeleJmeno & " | ", "") & CastkaPrijata & " " & MenaZdroj.Zkratka & " => " & CastkaVyplacena & " " & MenaCil.Zkratka & " | " & Zadano
            End If
        End Get
    End Property

    Public ReadOnly Property Stat() As String
        Get
            ' Walks Klient.Adresa.CastObce.Obec.Stat and returns its Nazev. It returns the
            ' fallback text when Klient, Adresa, CastObce or Stat is Nothing. The receipt's
            ' Country row uses this value.
            Return If(Me.Klient IsNot Nothing AndAlso Me.Klient.Adresa IsNot Nothing AndAlso Me.Klient.Adresa.CastObce IsNot Nothing AndAlso Me.Klient.Adresa.CastObce.Obec.Stat IsNot Nothing, Me.Klient.Adresa.CastObce.Obec.Stat.Nazev, "not set/neuveden")
        End Get
    End Property

    Public Function DejStornoSmeny() As clsSmena
        ' The reversal is done entirely by systemdb.StornujSmenu, which returns the resulting
        ' clsSmena.
        Return cz.solrovan.sys.systemdb.StornujSmenu(Me)
    End Function

    Public Sub Tisk()
        ' Builds the receipt with DejDoklad and passes it to clsZpracovaniDokumentu.Tiskni.
        common.clsZpracovaniDokumentu.Tiskni(Me.DejDoklad)
    End Sub

    Public Function DejDoklad() As System.Windows.Documents.FlowDocument
        ' Starts from the shared document, whose FontSize the headings scale by 1.4.
        Dim Document As System.Windows.Documents.FlowDocument = cz.solrovan.common.clsZpracovaniDokumentu.DejFlowDocument()

        ' Each pass appends a full receipt, so the document holds two identical copies one after
        ' the other.
        For Kopie As Integer = 1 To 2
            Dim HlavDoklad As Paragraph = New Paragraph
            HlavDoklad.FontSize = Document.FontSize * 1.4
            HlavDoklad.FontWeight = System.Windows.FontWeights.Bold
            HlavDoklad.TextAlignment = System.Windows.TextAlignment.Center
            With HlavDoklad
                .Inlines.Add(New System.Windows.Documents.Run("CHANGE RECEIPT no. " & Me.CisloDokladu))
            End With
            Document.Blocks.Add(HlavDoklad)


            ' The header text comes from the Hodnota of the Provozovatele parameters in
            ' clsParametr.Jadro, read again for each copy.
            With sys.clsParametr.Jadro
                Dim HdrPar As Paragraph = New Paragraph
                HdrPar.Inlines.Add(New System.Windows.Documents.Run(.NazevProvozovatele.Hodnota & " " & .PSCProvozovatele.Hodnota & " " & .ObecProvozovatele.Hodnota))
                HdrPar.Inlines.Add(New System.Windows.Documents.LineBreak)
                HdrPar.Inlines.Add(New System.Windows.Documents.Run("IČ: " & .ICProvozovatele.Hodnota & "             DIČ: " & .DICProvozovatele.Hodnota))

                Document.Blocks.Add(HdrPar)
            End With

            Dim DataTab As New List(Of String())
            ' A four-column table of client and payment details. A missing client leaves the name
            ' and passport cells empty, and the payment type and cheque number are fixed text.
            DataTab.Add(New String() {"Name:", If(Klient IsNot Nothing, Klient.CeleJmeno, ""), "Currency:", MenaZdroj.Zkratka})
            DataTab.Add(New String() {"Passport no.:", If(Klient IsNot Nothing, Klient.OP, ""), "Cash-cheque:", "Hotovost/Cash"})
            DataTab.Add(New String() {"Country:", Stat, "Cheque No.:", ""})
            Dim Tab As Table = cz.solrovan.common.clsZpracovaniDokumentu.VytvorTabulku(4, DataTab)
            Document.Blocks.Add(Tab)

            DataTab = New List(Of String())
            ' The rate is computed back from this row rather than read from a rate table:
            ' (CastkaVyplacena + Zaokrouhleni) / CastkaPrijata, rounded to 4 places. For example,
            ' 2498 paid plus 2 rounding over 100 received gives 25. A CastkaPrijata of 0 makes the
            ' Decimal division throw.
            DataTab.Add(New String() {"Rate:", CStr(Math.Round(((CastkaVyplacena + Zaokrouhleni) / CastkaPrijata), 4)), "Amount:", "*" & CastkaPrijata.ToString("# ##0.00") & " " & MenaZdroj.Zkratka & "*", "Rounding:", Zaokrouhleni.ToString("0.00") & " " & MenaCil.Zkratka})
            Tab = cz.solrovan.common.clsZpracovaniDokumentu.VytvorTabulku(6, DataTab)
            Document.Blocks.Add(Tab)


            Dim PrijPar As Paragraph = New Paragraph
            PrijPar.FontSize = Document.FontSize * 1.4
            PrijPar.FontWeight = System.Windows.FontWeights.Bold
            PrijPar.TextAlignment = System.Windows.TextAlignment.Center
            With PrijPar
                ' The net amount paid out, in MenaCil, printed large and bold.
                .Inlines.Add(New System.Windows.Documents.Run("Netto: " & CastkaVyplacena.ToString("# ##0.00") & " " & MenaCil.Zkratka))
            End With
            Document.Blocks.Add(PrijPar)


            Dim PatPar As Paragraph = New Paragraph
            PatPar.TextAlignment = System.Windows.TextAlignment.Right
            ' Margins of 50 above and 100 below set the footer apart from the next copy.
            PatPar.Margin = New System.Windows.Thickness(0, 50, 0, 100)
            With PatPar
                ' UzivatelZadal, MenaZdroj and MenaCil are read here and above without null
                ' checks, so a row missing any of them cannot produce a receipt.
                .Inlines.Add(New System.Windows.Documents.Run("Cashier: " & Me.UzivatelZadal.CeleJmeno))
                .Inlines.Add(New System.Windows.Documents.LineBreak)
                .Inlines.Add(New System.Windows.Documents.Run("Date and time: " & Me.Zadano.ToString))
            End With
            Document.Blocks.Add(PatPar)

        Next


        Return Document
    End Function

    '''**************************************************************************************************
    ''' <summary>
    ''' sekce definice metadat jako rest new terminované metodami, proměnnými a jinýma takovýma kekama
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' Defaults are set on the implicit return value, which is then passed ByRef to
    ''' UpravLoadParams, whose changes win.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM Smeny WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Smeny"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"
        GetLoadParams.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        GetLoadParams.ConnectionName = "System"
        GetLoadParams.TableName = "Smeny"
        GetLoadParams.HasValue = True
        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True
        GetLoadParams.CollectionName = "colSmeny"
        UpravLoadParams(GetLoadParams)
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Maximum lengths shared through mDelky. CisloDokladu's 20 is the length the CisloDokladu
    ''' setter truncates to.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property CisloDokladu() As Integer
            Get
                Return 20
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The amount received in MenaZdroj. The receipt divides by it to show the rate.
    ''' </summary>
    Public Property CastkaPrijata() As Decimal
        Get
            Return CDec(Me("CastkaPrijata"))
        End Get
        Set(ByVal Value As Decimal)
            If Not Me.MenimHodnotuPropertky("CastkaPrijata", Value) Then Exit Property
            Me("CastkaPrijata") = Value
        End Set
    End Property

    ''' <summary>
    ''' The amount paid out in MenaCil, printed as the receipt's Netto line.
    ''' </summary>
    Public Property CastkaVyplacena() As Decimal
        Get
            Return CDec(Me("CastkaVyplacena"))
        End Get
        Set(ByVal Value As Decimal)
            If Not Me.MenimHodnotuPropertky("CastkaVyplacena", Value) Then Exit Property
            Me("CastkaVyplacena") = Value
        End Set
    End Property

    Public Property CisloDokladu() As String
        Get
            Return CStr(Me("CisloDokladu"))
        End Get
        Set(ByVal Value As String)
            If Not Me.MenimHodnotuPropertky("CisloDokladu", Value) Then Exit Property
            ' The change check uses the full text, and only the stored value is cut to 20
            ' characters.
            If Value IsNot Nothing Then Value = Strings.Left(Value, 20)
            Me("CisloDokladu") = Value
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property Klient() As clsKlient
        Get
            ' Each object property stores only the related ID column and looks the object up in
            ' its shared collection on every get. Setting Nothing writes DBNull.
            Return If(IsNothing(Me("IDKlienti")), Nothing, cz.solrovan.common.TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(Me("IDKlienti"))))
        End Get
        Set(ByVal Value As clsKlient)
            Me("IDKlienti") = If(Value Is Nothing, DBNull.Value, CObj(Value.ID))
        End Set
    End Property

    Public Property MenaCil() As clsMena
        Get
            Return If(IsNothing(Me("IDMenyCil")), Nothing, cz.solrovan.common.TableBasedCollection(Of clsMena, Short).GetItem(CShort(Me("IDMenyCil"))))
        End Get
        Set(ByVal Value As clsMena)
            Me("IDMenyCil") = If(Value Is Nothing, DBNull.Value, CObj(Value.ID))
        End Set
    End Property

    Public Property MenaZdroj() As clsMena
        Get
            Return If(IsNothing(Me("IDMenyZdroj")), Nothing, cz.solrovan.common.TableBasedCollection(Of clsMena, Short).GetItem(CShort(Me("IDMenyZdroj"))))
        End Get
        Set(ByVal Value As clsMena)
            Me("IDMenyZdroj") = If(Value Is Nothing, DBNull.Value, CObj(Value.ID))
        End Set
    End Property

    ''' <summary>
    ''' Refers to another row of this same table by its Integer ID.
    ''' </summary>
    Public Property SmenaDobropisovana() As clsSmena
        Get
            Return If(IsNothing(Me("IDSmenyDobropisovana")), Nothing, cz.solrovan.common.TableBasedCollection(Of clsSmena, Integer).GetItem(CInt(Me("IDSmenyDobropisovana"))))
        End Get
        Set(ByVal Value As clsSmena)
            Me("IDSmenyDobropisovana") = If(Value Is Nothing, DBNull.Value, CObj(Value.ID))
        End Set
    End Property

    Public Property Terminal() As clsTerminal
        Get
            Return If(IsNothing(Me("IDTerminaly")), Nothing, cz.solrovan.common.TableBasedCollection(Of clsTerminal, Short).GetItem(CShort(Me("IDTerminaly"))))
        End Get
        Set(ByVal Value As clsTerminal)
            Me("IDTerminaly") = If(Value Is Nothing, DBNull.Value, CObj(Value.ID))
        End Set
    End Property

    Public Property UzivatelZadal() As clsUzivatel
        Get
            Return If(IsNothing(Me("IDUzivateleZadal")), Nothing, cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal"))))
        End Get
        Set(ByVal Value As clsUzivatel)
            Me("IDUzivateleZadal") = If(Value Is Nothing, DBNull.Value, CObj(Value.ID))
        End Set
    End Property

    Public Property Zadano() As Date
        Get
            Return CDate(Me("Zadano"))
        End Get
        Set(ByVal Value As Date)
            If Not Me.MenimHodnotuPropertky("Zadano", Value) Then Exit Property
            Me("Zadano") = Value
        End Set
    End Property

    ''' <summary>
    ''' Added to CastkaVyplacena when the receipt computes the rate, and printed with MenaCil's
    ''' code.
    ''' </summary>
    Public Property Zaokrouhleni() As Decimal
        Get
            Return CDec(Me("Zaokrouhleni"))
        End Get
        Set(ByVal Value As Decimal)
            If Not Me.MenimHodnotuPropertky("Zaokrouhleni", Value) Then Exit Property
            Me("Zaokrouhleni") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <cz.solrovan.common.PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' Zmenil is read as a user ID and looked up in the shared clsUzivatel collection.
            Return cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Maps each ID column to the object property built from it, so a change to IDMenyCil is
    ''' reported as MenaCil. Other columns keep their names.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKlienti"
                Return New String() {"Klient"}
            Case "IDMenyCil"
                Return New String() {"MenaCil"}
            Case "IDMenyZdroj"
                Return New String() {"MenaZdroj"}
            Case "IDSmenyDobropisovana"
                Return New String() {"SmenaDobropisovana"}
            Case "IDTerminaly"
                Return New String() {"Terminal"}
            Case "IDUzivateleZadal"
                Return New String() {"UzivatelZadal"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function


End Class
