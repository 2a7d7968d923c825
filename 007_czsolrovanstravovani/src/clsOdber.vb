' Wraps one row of the Odbery table in the Stravovani database as a data-row object whose
' properties read and write its columns. GetLoadParams describes how the shared colOdbery
' collection is loaded, then lets UpravLoadParams replace the initial query so that only recent
' rows that are not cancelled are fetched at first. Foreign key columns are exposed as objects
' looked up by key in their shared collections, and TranslateColumnNameToProperty maps each such
' column back to its property name. StrornujPohledavku passes the linked Pohledavka to
' StravovaniDB, then sets Stornovano and saves the row.
Imports cz.solrovan.sys
Imports cz.solrovan.common
Imports cz.solrovan.common.Roos
Imports System.ComponentModel
Public Class clsOdber

	Inherits DataRowBasedObject


	''' <summary>
	''' GetLoadParams calls this last, so the values set here replace the ones set there. The load
	''' type stays the same, but the initial query changes from an empty TOP 0 result to real rows.
	''' </summary>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
		LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		' Loads only rows whose Zruseno is null and whose DatumOdberu is strictly later than now
		' minus two days, time of day included. If GETDATE() is day D at 12:00, the cutoff is day
		' D-2 at 12:00: a row at D-2 11:00 is left out and one at D-2 13:00 is loaded.
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Odbery WHERE Zruseno IS NULL AND DatumOdberu > DATEADD(d,-2, GETDATE())"

	End Sub


	''' <summary>
	''' If StornujPohledavkuOdberu throws, Stornovano is not set and nothing is saved. If SaveMe
	''' throws, Stornovano has already been changed on this object. In both cases the exception only
	''' reaches clsLogError.LogError, so the caller cannot tell whether the call succeeded.
	''' </summary>
	Sub StrornujPohledavku()
		Try
			' Pohledavka is resolved from IDPohledavky through colPohledavky at this moment, and
			' it is Nothing when that column is Nothing.
			StravovaniDB.StornujPohledavkuOdberu(Me.Pohledavka)
			Me.Stornovano = DateTime.Now
			SaveMe()
		Catch ex As Exception
			clsLogError.LogError(ex)
		End Try
	End Sub

	''' <summary>
	''' The all-members query is unfiltered and rows are keyed by ID. The initial query returns no
	''' rows until UpravLoadParams replaces it.
	''' </summary>
	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

		GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM Odbery WHERE 1=1"
		GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Odbery"
		GetLoadParams.PrimaryKeyNameForQuery = "ID"
		GetLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

		GetLoadParams.ConnectionName = "Stravovani"
		GetLoadParams.TableName = "Odbery"

		GetLoadParams.HasValue = True

		GetLoadParams.HasColumnZmenil = True
		GetLoadParams.HasColumnZmeneno = True

		GetLoadParams.CollectionName = "colOdbery"

		' This must stay the last statement, because anything assigned after it would override
		' what UpravLoadParams sets.
		UpravLoadParams(GetLoadParams)
	End Function

	''' <summary>
	''' Konstruktor by neměl nikdy být použitý! Existuje jen kvůli apařbibárně závazným postupům pro implementaci kolekcí.
	''' </summary>
	''' <remarks>Tento konstruktor nepoužívej. Application Jadro vždy používá metodu GetItem z kolekce objektů.</remarks>
	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
	Public Sub New()
		MyBase.New()
		'do not use this constructor. Application Jadro always uses methods like collection.GetItem
	End Sub

	Public Property DatumOdberu As DateTime
		Get
			Return Me.Item("DatumOdberu")
		End Get
		Set(value As DateTime)
			If Me.MenimHodnotuPropertky("DatumOdberu", value) Then Me.Item("DatumOdberu") = value
		End Set
	End Property


	''' <summary>
	''' ID odběru.
	''' </summary>
	Public ReadOnly Property ID As Guid
		Get
			Return Me("ID")
		End Get
	End Property


	<PopisParametru(657)> _
	Public Property Klient As clsKlient
		Get
			' Every reference property follows this pattern. A Nothing column gives Nothing.
			' Otherwise the stored key is cast to the key type of the target collection and looked
			' up with GetItem: Integer here, Short for Omezeni and users, Guid for Pohledavka and
			' Pruchod.
			If Me("IDKlienti") Is Nothing Then
				Return Nothing
			Else
				Return colKlienti.GetItem(CType(Me("IDKlienti"), Integer))
			End If
		End Get
		Set(value As clsKlient)
			' Reference setters store DBNull.Value to clear the column and the referenced object's
			' ID otherwise. Unlike the date setters, they write without calling
			' MenimHodnotuPropertky.
			If value Is Nothing Then
				Me("IDKlienti") = DBNull.Value
			Else
				Me("IDKlienti") = value.ID
			End If
		End Set
	End Property

	Public Property ObjednavkaStravovani As clsObjednavkaStravovani
		Get
			If Me("IDObjednavkyStravovani") Is Nothing Then
				Return Nothing
			Else
				Return colObjednavkyStravovani.GetItem(CType(Me("IDObjednavkyStravovani"), Integer))
			End If
		End Get
		Set(value As clsObjednavkaStravovani)
			If value Is Nothing Then
				Me("IDObjednavkyStravovani") = DBNull.Value
			Else
				Me("IDObjednavkyStravovani") = value.ID
			End If
		End Set
	End Property

	<PopisParametru(3268)> _
	Public Property Omezeni As clsOmezeni
		Get
			If Me("IDOmezeni") Is Nothing Then
				Return Nothing
			Else
				Return colOmezeni.GetItem(CType(Me("IDOmezeni"), Short))
			End If
		End Get
		Set(value As clsOmezeni)
			If value Is Nothing Then
				Me("IDOmezeni") = DBNull.Value
			Else
				Me("IDOmezeni") = value.ID
			End If
		End Set
	End Property

	<PopisParametru(3680)> _
	Public Property Pohledavka As clsPohledavka
		Get
			If Me("IDPohledavky") Is Nothing Then
				Return Nothing
			Else
				Return colPohledavky.GetItem(CType(Me("IDPohledavky"), Guid))
			End If
		End Get
		Set(value As clsPohledavka)
			If value Is Nothing Then
				Me("IDPohledavky") = DBNull.Value
			Else
				Me("IDPohledavky") = value.ID
			End If
		End Set
	End Property

	Public Property PolozkaUzaverkyOdberu As clsPolozkaUzaverkyOdberu
		Get
			If Me("IDPolozkyUzaverkyOdberu") Is Nothing Then
				Return Nothing
			Else
				Return colPolozkyUzaverkyOdberu.GetItem(CType(Me("IDPolozkyUzaverkyOdberu"), Integer))
			End If
		End Get
		Set(value As clsPolozkaUzaverkyOdberu)
			If value Is Nothing Then
				Me("IDPolozkyUzaverkyOdberu") = DBNull.Value
			Else
				Me("IDPolozkyUzaverkyOdberu") = value.ID
			End If
		End Set
	End Property


	<PopisParametru(2071)> _
	Public Property Produkt As clsProdukt
		Get
			If Me("IDProdukty") Is Nothing Then
				Return Nothing
			Else
				Return colProdukty.GetItem(CType(Me("IDProdukty"), Integer))
			End If
		End Get
		Set(value As clsProdukt)
			If value Is Nothing Then
				Me("IDProdukty") = DBNull.Value
			Else
				Me("IDProdukty") = value.ID
			End If
		End Set
	End Property

	<PopisParametru(4192)> _
	Public Property Pruchod As clsPruchod
		Get
			If Me("IDPruchody") Is Nothing Then
				Return Nothing
			Else
				Return colPruchody.GetItem(CType(Me("IDPruchody"), Guid))
			End If
		End Get
		Set(value As clsPruchod)
			If value Is Nothing Then
				Me("IDPruchody") = DBNull.Value
			Else
				Me("IDPruchody") = value.ID
			End If
		End Set
	End Property

	Public Property UzivatelZadal As clsUzivatel
		Get
			If Me("IDUzivateleZadal") Is Nothing Then
				Return Nothing
			Else
				Return colUzivatele.GetItem(CType(Me("IDUzivateleZadal"), Short))
			End If
		End Get
		Set(value As clsUzivatel)
			If value Is Nothing Then
				Me("IDUzivateleZadal") = DBNull.Value
			Else
				Me("IDUzivateleZadal") = value.ID
			End If
		End Set
	End Property

	Public Property UzivatelZrusil As clsUzivatel
		Get
			If Me("IDUzivateleZrusil") Is Nothing Then
				Return Nothing
			Else
				Return colUzivatele.GetItem(CType(Me("IDUzivateleZrusil"), Short))
			End If
		End Get
		Set(value As clsUzivatel)
			If value Is Nothing Then
				Me("IDUzivateleZrusil") = DBNull.Value
			Else
				Me("IDUzivateleZrusil") = value.ID
			End If
		End Set
	End Property

	Public Property Stornovano As DateTime?
		Get
			Return Me("Stornovano")
		End Get
		Set(value As DateTime?)
			' Scalar setters write the column only when MenimHodnotuPropertky returns True for the
			' new value. StrornujPohledavku sets this property to the current time.
			If Me.MenimHodnotuPropertky("Stornovano", value) Then Me("Stornovano") = value
		End Set
	End Property


	Public Property Zadano As DateTime
		Get
			Return Me("Zadano")
		End Get
		Set(value As DateTime)
			If Me.MenimHodnotuPropertky("Zadano", value) Then Me("Zadano") = value
		End Set
	End Property


	Public ReadOnly Property Zmeneno As DateTime
		Get
			Return Me("Zmeneno")
		End Get
	End Property


	<PopisParametru(102)> _
	Public ReadOnly Property Zmenil As clsUzivatel
		Get
			Return colUzivatele.GetItem(CType(Me("Zmenil"), Short))
		End Get
	End Property

	Public Property Zruseno As DateTime?
		Get
			Return Me("Zruseno")
		End Get
		Set(value As DateTime?)
			If Me.MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
		End Set
	End Property


    ''' <summary>
    ''' Returns the property names that expose a column. Each foreign key column maps to its one
    ''' object property: IDProdukty gives {"Produkt"} and IDUzivateleZrusil gives
    ''' {"UzivatelZrusil"}. Any other column, such as DatumOdberu, maps to a one-element array
    ''' holding its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()

        Select Case ColumnName
            Case "IDKlienti"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "Klient"
                Return PriorityProperty

            Case "IDObjednavkyStravovani"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "ObjednavkaStravovani"
                Return PriorityProperty

            Case "IDOmezeni"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "Omezeni"
                Return PriorityProperty

            Case "IDPohledavky"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "Pohledavka"
                Return PriorityProperty

            Case "IDPolozkyUzaverkyOdberu"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "PolozkaUzaverkyOdberu"
                Return PriorityProperty

            Case "IDProdukty"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "Produkt"
                Return PriorityProperty

            Case "IDPruchody"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "Pruchod"
                Return PriorityProperty

            Case "IDUzivateleZadal"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "UzivatelZadal"
                Return PriorityProperty

            Case "IDUzivateleZrusil"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "UzivatelZrusil"
                Return PriorityProperty

            ' A new column needs its own Case here only if it is exposed under a different
            ' property name.
            Case Else
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = ColumnName
                Return PriorityProperty

        End Select

    End Function

End Class
