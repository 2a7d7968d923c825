' Models loans stored in the Vypujcky table. Each clsVypujcka links a loan type and a stay,
' records who issued and who took back the item and when, and carries start, end and a note.
' GetLoadParams builds the base settings, and UpravLoadParams narrows the first load to loans not
' yet returned, with further rows fetched on demand. Saving a new loan stamps the issuing user and
' Vydano, while Vratit stamps the receiving user and Prijato and saves. colVypujcky holds rows
' from HotelDB, and vcolVypujcky shows the open loans of one stay, optionally of one type.
Imports cz.solrovan.common

Public Class clsVypujcka
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs the base adjustment first, then replaces the SmallStatic mode and the TOP 0 query set
    ''' in GetLoadParams. As a result, the first load reads every loan whose Prijato is empty, and
    ''' the collection switches to on-demand loading.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        With LoadParams
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .LoadCommandForInitialLoad = "SELECT * FROM Vypujcky WHERE Prijato IS NULL"
        End With
    End Sub
    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' An unsaved loan shows resource text 3902 plus the type name, or an empty name when
            ' no type is set. A saved loan needs TypVypujcky to be set and shows the type name, "
            ' | " and the short start date.
            If IsNew Then Return Roos.GRS(3902) & " | " & If(TypVypujcky Is Nothing, "", TypVypujcky.Nazev)
            Return TypVypujcky.Nazev & " | " & Zacatek.ToShortDateString
        End Get
    End Property

    ''' <summary>
    ''' Runs after the base hook, so every new loan gets the logged-in user and the current time
    ''' just before its first save, overwriting any values set earlier.
    ''' </summary>
    Protected Overrides Sub OnBeforeSaveOfNewItem()
        MyBase.OnBeforeSaveOfNewItem()
        UzivatelVydal = sys.clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        Vydano = Now
    End Sub
    ''' <summary>
    ''' Marks the loan as returned by the logged-in user at the current time and saves at once. Once
    ''' Prijato is filled, the row no longer matches the open-loan filters used by the initial load
    ''' and by vcolVypujcky.
    ''' </summary>
    Public Sub Vratit()
        UzivatelPrijal = sys.clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        Prijato = Now
        Me.SaveMe()
    End Sub

    ''' <summary>
    ''' Poznamka returns 300, the length the Poznamka setter cuts to.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Poznamka As Integer
            Get
                Return 300
            End Get
        End Property
    End Class
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim params As New LoadParams
        With params
            .LoadCommandForAllMembers = "SELECT * FROM Vypujcky WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Vypujcky"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Hotel"
            .TableName = "Vypujcky"
            .HasValue = True
            ' The Vypujcky table is declared without Zmenil or Zmeneno columns, unlike UcelyCesty
            ' and VyuctovaniSluzeb.
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colVypujcky"
        End With
        UpravLoadParams(params)
        Return params
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return Me.Item("ID")
        End Get
    End Property
    Public Property TypVypujcky As clsTypVypujcky
        Get
            ' Nothing from Item means no type. Otherwise the stored value is cast to Int16 for
            ' colTypyVypujcek.
            If Me.Item("IDTypyVypujcek") Is Nothing Then Return Nothing
            Return colTypyVypujcek.GetItem(CType(Me.Item("IDTypyVypujcek"), Int16))
        End Get
        Set(value As clsTypVypujcky)
            ' Nothing clears the column with DBNull. Otherwise only the type's ID is stored.
            If value Is Nothing Then
                Me.Item("IDTypyVypujcek") = DBNull.Value
            Else
                Me.Item("IDTypyVypujcek") = value.ID
            End If
        End Set
    End Property
    Public Property Ubytovani As clsUbytovani
        Get
            If Me.Item("IDUbytovani") Is Nothing Then Return Nothing
            ' The stored stay key is cast to Integer, the key type of colUbytovani.
            Return colUbytovani.GetItem(CType(Me.Item("IDUbytovani"), Integer))
        End Get
        Set(value As clsUbytovani)
            If value Is Nothing Then
                Me.Item("IDUbytovani") = DBNull.Value
            Else
                Me.Item("IDUbytovani") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(853)>
    Public Property UzivatelPrijal As sys.clsUzivatel
        Get
            ' The same Nothing check and Short cast apply to both user references, UzivatelPrijal
            ' and UzivatelVydal.
            If Me.Item("IDUzivatelePrijal") Is Nothing Then Return Nothing
            Return sys.colUzivatele.GetItem(CType(Me.Item("IDUzivatelePrijal"), Short))
        End Get
        Set(value As sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivatelePrijal") = DBNull.Value
            Else
                Me.Item("IDUzivatelePrijal") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(510)>
    Public Property UzivatelVydal As sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleVydal") Is Nothing Then Return Nothing
            Return sys.colUzivatele.GetItem(CType(Me.Item("IDUzivateleVydal"), Short))
        End Get
        Set(value As sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleVydal") = DBNull.Value
            Else
                Me.Item("IDUzivateleVydal") = value.ID
            End If
        End Set
    End Property
    Public Property Konec As Date
        Get
            Return Me.Item("Konec")
        End Get
        Set(value As Date)
            If MenimHodnotuPropertky("Konec", value) Then
                Me.Item("Konec") = value
            End If
        End Set
    End Property
    Public Property Poznamka As String
        Get
            Return Me.Item("Poznamka")
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("Poznamka", value) Then
                ' A note longer than 300 characters keeps only its first 300.
                If value IsNot Nothing Then value = Left(value, 300)
                Me.Item("Poznamka") = value
            End If
        End Set
    End Property
    Public Property Prijato As Date?
        Get
            Return Me.Item("Prijato")
        End Get
        Set(value As Date?)
            ' Prijato and Vydano are nullable, so Nothing means the loan has not yet been returned
            ' or issued.
            If MenimHodnotuPropertky("Prijato", value) Then
                Me.Item("Prijato") = value
            End If
        End Set
    End Property
    Public Property Vydano As Date?
        Get
            Return Me.Item("Vydano")
        End Get
        Set(value As Date?)
            If MenimHodnotuPropertky("Vydano", value) Then
                Me.Item("Vydano") = value
            End If
        End Set
    End Property
    Public Property Zacatek As Date
        Get
            Return Me.Item("Zacatek")
        End Get
        Set(value As Date)
            If MenimHodnotuPropertky("Zacatek", value) Then
                Me.Item("Zacatek") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each foreign-key column maps to the property that exposes the referenced object. Other
    ''' columns keep their own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDTypyVypujcek" : Return {"TypVypujcky"}
            Case "IDUbytovani" : Return {"Ubytovani"}
            Case "IDUzivatelePrijal" : Return {"UzivatelPrijal"}
            Case "IDUzivateleVydal" : Return {"UzivatelVydal"}
            Case Else : Return {ColumnName}
        End Select
    End Function

End Class
Public Class colVypujcky
    Inherits TableBasedCollection(Of clsVypujcka, Integer)

    ''' <summary>
    ''' Loads the loans of one stay and type through HotelDB and returns them as a table collection.
    ''' </summary>
    Public Shared Function DejVypujckuKUbytovani(ByVal Ubytovani As clsUbytovani, ByVal TypVypujcky As clsTypVypujcky) As colVypujcky
        Return HotelDB.DejVypujcky(Ubytovani, TypVypujcky)
    End Function
    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
Public Class vcolVypujcky
    Inherits ViewBasedCollection(Of clsVypujcka, Integer)

    Friend Sub New(ByVal Ubytovani As clsUbytovani)
        ' Shows the open loans of the stay, newest start first, and for equal starts the latest
        ' end first. The ID is appended directly into the filter text.
        MyBase.New("IDUbytovani=" & Ubytovani.ID & " AND Prijato IS NULL", "Zacatek DESC, Konec DESC")
    End Sub
    Friend Sub New(ByVal Ubytovani As clsUbytovani, ByVal TypVypujcky As clsTypVypujcky)
        ' Uses the same filter, narrowed to one loan type by its ID.
        MyBase.New("IDUbytovani=" & Ubytovani.ID & " AND Prijato IS NULL AND IDTypyVypujcek = " & TypVypujcky.ID, "Zacatek DESC, Konec DESC")
    End Sub
End Class
