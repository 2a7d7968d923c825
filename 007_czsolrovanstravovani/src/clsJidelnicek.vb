' Represents menu entries from the Jidelnicky table as clsJidelnicek objects, each tying a Produkt
' to a DatumVydeje, a DobaVydeje and a Provoz, together with a window number, counters and audit
' columns. Properties read and write the data row through the inherited indexer, resolve foreign
' keys through shared typed collections, and TranslateColumnNameToProperty maps key columns back
' to property names for change reporting. The initial shared load is narrowed to recent rows that
' are not cancelled. colJidelnicky forwards bulk inserts, copying, cancellation and date-based
' queries to StravovaniDB and wraps returned tables in new collections, while vcolJidelnicky
' offers a filtered, sorted view and lets code in the same assembly raise its change event.
Imports System.Collections.Specialized
Imports cz.solrovan.common

Public Class clsJidelnicek
    Inherits DataRowBasedObject
    Implements ITypZalozkyTSJidelnicek

    ''' <summary>
    ''' After the base adjustments, the initial load keeps only rows whose Zruseno is empty and
    ''' whose DatumVydeje is at or after the server's current time minus seven days; because GetDate
    ''' includes the time of day, a DatumVydeje at midnight exactly seven days ago falls before that
    ''' cutoff whenever the load runs after midnight.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Jidelnicky WHERE DatumVydeje>=dateadd(d,-7,GetDate()) AND Zruseno IS NULL"
    End Sub

    ''' <summary>
    ''' Takes its value from the linked Produkt's property of the same name; nothing in this row is
    ''' consulted.
    ''' </summary>
    Public ReadOnly Property NazevProTVControll As String Implements ITypZalozkyTSJidelnicek.NazevProTVControll
        Get
            Return Produkt.NazevProTVControll
        End Get
    End Property

    ''' <summary>
    ''' Kept in this object only and not written to the data row; unlike KatalogObjednavek in
    ''' clsDobaVydeje, its setter raises no change notification.
    ''' </summary>
    Private mTypZalozkyTS As clsTypZalozkyTS
    Public Property TypZalozkyTS As clsTypZalozkyTS
        Get
            Return mTypZalozkyTS
        End Get
        Set(ByVal value As clsTypZalozkyTS)
            mTypZalozkyTS = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults for the Jidelnicky table; UpravLoadParams receives lp ByRef, and its later
    ''' assignments, such as the narrowed initial-load query, replace the TOP 0 command set here.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim lp As LoadParams
        lp.LoadCommandForAllMembers="SELECT * FROM Jidelnicky WHERE 1=1"
        lp.LoadCommandForInitialLoad="SELECT TOP 0 * FROM Jidelnicky"
        lp.PrimaryKeyNameForQuery="ID"
        lp.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        lp.ConnectionName = "Stravovani"
        lp.TableName = "Jidelnicky"
        lp.HasValue = True
        lp.HasColumnZmenil = True
        lp.HasColumnZmeneno = True
        lp.CollectionName = "colJidelnicky"
	    UpravLoadParams(lp)
        Return lp
    End Function

	''' <summary>
	''' Needed by the collection to create instances; items should be obtained through GetItem.
	''' </summary>
	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

	Public Property CisloOkna As Byte
		Get
			Return me("CisloOkna")
		End Get
		Set(value As Byte)
			' Each scalar setter in this class follows this pattern: the row is written only when
			' MenimHodnotuPropertky returns True.
			if not MenimHodnotuPropertky("CisloOkna", value) then return
			me("CisloOkna") = value
		End Set
	End Property

	Public Property DatumVydeje As Date
		Get
			Return me("DatumVydeje")
		End Get
		Set(value As Date)
			if not MenimHodnotuPropertky("DatumVydeje", value) then return
			me("DatumVydeje") = value
		End Set
	End Property

	Public ReadOnly Property ID As Integer
		Get
			Return me("ID")
		End Get
	End Property

	<PopisParametru(1726)>
	Public Property DobaVydeje As clsDobaVydeje
		Get
			If me("IDDobyVydeje") Is Nothing Then Return Nothing
			' The Byte key type matches clsDobaVydeje.ID and the key of colDobyVydeje.
			Return TableBasedCollection(Of clsDobaVydeje, Byte).GetItem(me("IDDobyVydeje"))
		End Get
		Set(value As clsDobaVydeje)
			' Nothing clears the link by storing DBNull.Value; a non-null value stores only its
			' ID, so the object is looked up again on each read.
			if value is Nothing then
				me("IDDobyVydeje") = DBNull.Value
			else
				me("IDDobyVydeje") = value.ID
			end if
		End Set
	End Property

	<PopisParametru(2071)>
	Public Property Produkt As clsProdukt
		Get
			If me("IDProdukty") Is Nothing Then Return Nothing
			Return TableBasedCollection(Of clsProdukt, Integer).GetItem(me("IDProdukty"))
		End Get
		Set(value As clsProdukt)
			if value is Nothing then
				me("IDProdukty") = DBNull.Value
			else
				me("IDProdukty") = value.ID
			end if
		End Set
	End Property

   <PopisParametru(23)>
    Public Property Provoz As cz.solrovan.sys.clsProvoz
        Get
            If me("IDProvozy") Is Nothing Then Return Nothing
            ' Provoz lookups use the Short key type, as do the user lookups below.
            Return TableBasedCollection(Of cz.solrovan.sys.clsProvoz, Short).GetItem(me("IDProvozy"))
        End Get
        Set(value As cz.solrovan.sys.clsProvoz)
            if value is Nothing then
                me("IDProvozy") = DBNull.Value
            else
                me("IDProvozy") = value.ID
            end if
        End Set
    End Property

	<PopisParametru(596)>
	Public Property UzivatelZadal As cz.solrovan.sys.clsUzivatel
		Get
			If me("IDUzivateleZadal") Is Nothing Then Return Nothing
			Return TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(me("IDUzivateleZadal"))
		End Get
		Set(value As cz.solrovan.sys.clsUzivatel)
			if value is Nothing then
				me("IDUzivateleZadal") = DBNull.Value
			else
				me("IDUzivateleZadal") = value.ID
			end if
		End Set
	End Property

	<PopisParametru(1430)>
	Public Property UzivatelZrusil As cz.solrovan.sys.clsUzivatel
		Get
			If me("IDUzivateleZrusil") Is Nothing Then Return Nothing
			Return TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(me("IDUzivateleZrusil"))
		End Get
		Set(value As cz.solrovan.sys.clsUzivatel)
			if value is Nothing then
				me("IDUzivateleZrusil") = DBNull.Value
			else
				me("IDUzivateleZrusil") = value.ID
			end if
		End Set
	End Property

	Public Property JeSpolecneJidlo As Boolean
		Get
			Return me("JeSpolecneJidlo")
		End Get
		Set(value As Boolean)
			if not MenimHodnotuPropertky("JeSpolecneJidlo", value) then return
			me("JeSpolecneJidlo") = value
		End Set
	End Property

    Public Property JeZobrazovano As Boolean
        Get
            Return me("JeZobrazovano")
        End Get
        Set(value As Boolean)
            If Not MenimHodnotuPropertky("JeZobrazovano", value) Then Return
            me("JeZobrazovano") = value
        End Set
    End Property

    ''' <summary>
    ''' Declared nullable, unlike Vydano, so the setter accepts Nothing and passes it to
    ''' MenimHodnotuPropertky and the row.
    ''' </summary>
    Public Property PocetPorci As Integer?
        Get
            Return me("PocetPorci")
        End Get
        Set(value As Integer?)
            if not MenimHodnotuPropertky("PocetPorci", value) then return
            me("PocetPorci") = value
        End Set
    End Property

	Public Property Vydano As Integer
		Get
			Return me("Vydano")
		End Get
		Set(value As Integer)
			if not MenimHodnotuPropertky("Vydano", value) then return
			me("Vydano") = value
		End Set
	End Property

	Public Property Zadano As Date
		Get
			Return me("Zadano")
		End Get
		Set(value As Date)
			if not MenimHodnotuPropertky("Zadano", value) then return
			me("Zadano") = value
		End Set
	End Property

	Public ReadOnly Property Zmeneno As Date
		Get
			Return me("Zmeneno")
		End Get
	End Property

	<PopisParametru(102)>
	Public ReadOnly Property Zmenil As cz.solrovan.sys.clsUzivatel
		Get
			' Read-only; the editing user is resolved from the Zmenil column, which GetLoadParams
			' declares through HasColumnZmenil.
			Return TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(me("Zmenil"))
		End Get
	End Property

	Public Property Zruseno As Date?
		Get
			Return me("Zruseno")
		End Get
		Set(value As Date?)
			if not MenimHodnotuPropertky("Zruseno", value) then return
			me("Zruseno") = value
		End Set
	End Property


''' <summary>
''' For example "IDDobyVydeje" yields {"DobaVydeje"}, while "Vydano" or "Zmenil" already match their
''' property names and are returned unchanged.
''' </summary>
Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
	Select Case ColumnName
		Case "IDDobyVydeje"
			Return New String() {"DobaVydeje"}
		Case "IDProdukty"
			Return New String() {"Produkt"}
		Case "IDProvozy"
			Return New String() {"Provoz"}
		Case "IDUzivateleZadal"
			Return New String() {"UzivatelZadal"}
		Case "IDUzivateleZrusil"
			Return New String() {"UzivatelZrusil"}
	End Select
	Return New String() {ColumnName}
End Function

End Class

Public Class colJidelnicky
    Inherits TableBasedCollection(Of clsJidelnicek, Integer)

    ''' <summary>
    ''' Built once when colJidelnicky is first initialized, wrapping the shared data table.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colJidelnicky(SharedDataTable)

    ''' <summary>
    ''' TabulkaProduktID is passed through as a string, together with the range DatumOd to DatumDo,
    ''' for StravovaniDB to interpret.
    ''' </summary>
    Public Shared Sub HromadneVlozeniDoJidelnicku(ByVal TabulkaProduktID As String, ByVal Provoz As cz.solrovan.sys.clsProvoz, ByVal DobaVydeje As clsDobaVydeje, ByVal DatumOd As Date, ByVal DatumDo As Date)
        StravovaniDB.HromadneVlozeniDoJidelnicku(TabulkaProduktID, Provoz, DobaVydeje, DatumOd, DatumDo)
    End Sub

    ''' <summary>
    ''' Takes the same arguments as HromadneVlozeniDoJidelnicku but forwards them to
    ''' StravovaniDB.HromadneVlozeniDoJidelnickuAKataloguObjednavek instead.
    ''' </summary>
    Public Shared Sub HromadneVlozeniDoJidelnicku2(ByVal TabulkaProduktID As String, ByVal Provoz As cz.solrovan.sys.clsProvoz, ByVal DobaVydeje As clsDobaVydeje, ByVal DatumOd As Date, ByVal DatumDo As Date)
        StravovaniDB.HromadneVlozeniDoJidelnickuAKataloguObjednavek(TabulkaProduktID, Provoz, DobaVydeje, DatumOd, DatumDo)
    End Sub

    Public Shared Sub ZrusProduktuuOdZitrka(ByVal Produkt As clsProdukt, ByVal Provoz As cz.solrovan.sys.clsProvoz, ByVal DobaVydeje As clsDobaVydeje)
        ' Any missing argument makes the call a silent no-op: nothing reaches the database and no
        ' error is raised.
        If Produkt Is Nothing OrElse Provoz Is Nothing OrElse DobaVydeje Is Nothing Then
            Return
        End If
        StravovaniDB.ZrusProduktuuOdZitrka(Produkt, Provoz, DobaVydeje)
    End Sub


    ''' <summary>
    ''' Takes the Provoz as a plain ID and returns the raw DataTable rather than a collection.
    ''' </summary>
    Public Shared Function DejVsechnaMenu(ByVal Datum As Date, ByVal ProvozID As Integer) As DataTable
        Return StravovaniDB.DejVsechnaMenu(Datum, ProvozID)
    End Function

    ''' <summary>
    ''' Each call wraps the query result in a new collection, separate from the shared one; note
    ''' that this method takes DobaVydeje first, while DejJidelnickyKatalogu takes Provoz first.
    ''' </summary>
    Public Shared Function DejAktulaniJidelnicek(ByVal pDobaVydeje As clsDobaVydeje, ByVal pDatum As Date, ByVal pProvoz As cz.solrovan.sys.clsProvoz) As colJidelnicky
        Dim dt As DataTable = StravovaniDB.DejJidelnickyNaDnes(pDobaVydeje, pDatum, pProvoz)
        Return New colJidelnicky(dt)
    End Function

    Public Shared Function DejJidelnickyKatalogu(ByVal pProvoz As cz.solrovan.sys.clsProvoz, ByVal pDobaVydeje As clsDobaVydeje, ByVal pDatum As Date) As colJidelnicky
        Dim dt As DataTable = StravovaniDB.DejJidelnickyVKatalogu(pProvoz, pDobaVydeje, pDatum)
        Return New colJidelnicky(dt)
    End Function

    ''' <summary>
    ''' Every argument, including the category filter string, is passed through unchanged; source
    ''' and target are each given by a Provoz, a DobaVydeje and a date.
    ''' </summary>
    Public Shared Sub ZkopirujJidelnicky(ByVal ProvozZ As cz.solrovan.sys.clsProvoz, ByVal ProvozNa As cz.solrovan.sys.clsProvoz, ByVal DobaVydejeZ As clsDobaVydeje, ByVal DobaVydejeNa As clsDobaVydeje, ByVal DatumZ As Date, ByVal DatumNa As Date, ByVal FiltrKategorii As String)
        StravovaniDB.ZkopirujJidelnicky(ProvozZ, ProvozNa, DobaVydejeZ, DobaVydejeNa, DatumZ, DatumNa, FiltrKategorii)
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolJidelnicky
    Inherits ViewBasedCollection(Of clsJidelnicek, Integer)
    ''' <summary>
    ''' RowFilter and Sort are handed to the base unchanged and decide which clsJidelnicek rows the
    ''' view shows and in what order.
    ''' </summary>
    Public Sub New(RowFilter As String, Sort As String)
        MyBase.new(RowFilter, Sort)
    End Sub

    ''' <summary>
    ''' Exposes the protected OnCollectionChanged to code in the same assembly, so that code can
    ''' make this view announce a change.
    ''' </summary>
    Friend Sub RaiseCollectionChanged(e As NotifyCollectionChangedEventArgs)
        MyBase.OnCollectionChanged(e)
    End Sub

End Class
