' Wraps one row of the Kapacity table as a capacity that ties a price group (IDCenoveSkupiny) to a
' room type (IDTypyPokoju), with an optional name of up to 20 characters. GetLoadParams describes
' the table, connection and queries, then passes them to UpravLoadParams, whose settings win.
' Foreign keys are resolved on read through colCenoveSkupiny, colTypyPokoju and colUzivatele. The
' save query gets a call to dbo.PrepocetPoradnikyVolnaLuzka appended, and saving a new row raises
' PropertyChanged for Pokoje, which has no view while the row is new.
Imports cz.solrovan.sys
Imports cz.solrovan.common
Public Class clsKapacita
    Inherits DataRowBasedObject

#Region " Úprava načítacích parametrů "
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        ' Runs after GetLoadParams has set SmallStatic, so this value is the one that
        ' takes effect.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
    End Sub
#End Region 'Úprava načítacích parametrů

#Region " Validace "
    ''' <summary>
    ''' Vrátí pole těch vlastností objektu, které jsou povinné
    ''' </summary>
    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' Price group and room type must be filled in; Nazev is not required, which is why
        ' NazevNeboPopis falls back to the composed description.
        Return New String() {NameOf(TypPokoje), NameOf(CenovaSkupina)}
    End Function
#End Region 'Validace

#Region " Nedatové metody "
    Public Overrides Sub SaveMe()
        ' IsNew is read before the base save, since the save may change it; the captured value
        ' decides whether bindings are told that Pokoje is now available.
        Dim JeNovy = IsNew
        MyBase.SaveMe()
        If JeNovy Then
            ' Pokoje returned Nothing while the row was new, so this notification makes bound
            ' views read it again and get the room view.
            Me.OnPropertyChanged(NameOf(Pokoje))
        End If
    End Sub
    Public Overrides ReadOnly Property ToStringP As String
        Get
            If IsNew Then
                Return Roos.GRS(3769)
            Else
                Return NazevNeboPopis
            End If
        End Get
    End Property
    Public ReadOnly Property NazevNeboPopis As String
        Get
            ' VB treats Nothing as equal to "", so both an empty and a missing name fall back to
            ' Popis; for example, price group "A" and room type "B" give "A | B".
            If Nazev = "" Then
                Return Popis
            Else
                Return Nazev
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            Return Nazev & " | " & CenovaSkupina.Nazev & " | " & TypPokoje.Nazev
        End Get
    End Property
    Public ReadOnly Property Popis As String
        Get
            Return CenovaSkupina.Nazev & " | " & TypPokoje.Nazev
        End Get
    End Property
    Public Overloads ReadOnly Property Pokoje As vcolPokoje
        Get
            If IsNew Then
                Return Nothing
            End If
            ' A Static local in an instance property is kept per object, so each saved capacity
            ' builds its vcolPokoje once, on the first read after it stops being new, and reuses
            ' it afterwards.
            Static tmp As vcolPokoje = New vcolPokoje(Me)
            Return tmp
        End Get
    End Property
    Public Function PocetPokojuNaBlocich(Bloky As colVybraneBloky) As Integer
        ' A new capacity answers 0 without asking colPokoje; the overload below does the same for
        ' an observable list of blocks.
        If IsNew Then
            Return 0
        Else
            Return colPokoje.PocetPokojuNaBlocich(Me, Bloky)
        End If
    End Function
    Public Function PocetPokojuNaBlocich(Bloky As ObjectModel.ObservableCollection(Of clsBlok)) As Integer
        If IsNew Then
            Return 0
        Else
            Return colPokoje.PocetPokojuNaBlocich(Me, Bloky)
        End If
    End Function
#End Region 'Nedatové metody

#Region "Prasarny"
    Protected Overrides Sub AlterSaveQuery(SQL As System.Text.StringBuilder)
        ' Appended after the statements already in the builder, so the procedure runs at the end
        ' of the same save batch, with the logged-in user's ID passed through
        ' clsSQLDatabase.NotNull.
        SQL.AppendLine("EXECUTE dbo.PrepocetPoradnikyVolnaLuzka " & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
    End Sub
#End Region 'Prasarny

#Region " Datové metody "
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim LP As New LoadParams
        ' LoadCommandForInitialLoad (no rows) is not run under SmallStatic. Rows come from the
        ' all-members command: all of them at the first load (colKapacity.DejVsechnyKapacity).
        LP.LoadCommandForAllMembers = "SELECT * FROM Kapacity WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Kapacity"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LP.ConnectionName = "Hotel"
        LP.TableName = "Kapacity"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colKapacity"
        UpravLoadParams(LP)
        Return LP
    End Function
    ''' <summary>
    ''' A direct call produces an Obsolete warning; the message says the collection needs this
    ''' constructor and sends callers to the collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub
    Public Overloads ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    Public ReadOnly Property ID As Integer
        Get
            Return Me(NameOf(ID))
        End Get
    End Property
    Public Overloads Property CenovaSkupina As clsCenovaSkupina
        Get
            ' The raw foreign-key value is checked before the colCenoveSkupiny lookup. Unlike
            ' Nazev, the setter writes without the MenimHodnotuPropertky check, storing DBNull for
            ' Nothing.
            If Me("IDCenoveSkupiny") Is Nothing Then
                Return Nothing
            Else
                Return colCenoveSkupiny.GetItem(Me("IDCenoveSkupiny"))
            End If
        End Get
        Set(value As clsCenovaSkupina)
            If value Is Nothing Then
                Me("IDCenoveSkupiny") = DBNull.Value
            Else
                Me("IDCenoveSkupiny") = value.ID
            End If
        End Set
    End Property
    Public Overloads Property TypPokoje As clsTypPokoje
        Get
            If Me("IDTypyPokoju") Is Nothing Then
                Return Nothing
            Else
                Return colTypyPokoju.GetItem(Me("IDTypyPokoju"))
            End If
        End Get
        Set(value As clsTypPokoje)
            If value Is Nothing Then
                Me("IDTypyPokoju") = DBNull.Value
            Else
                Me("IDTypyPokoju") = value.ID
            End If
        End Set
    End Property
    Public Overloads Property Nazev As String
        Get
            Return Me(NameOf(Nazev))
        End Get
        Set(value As String)
            ' When MenimHodnotuPropertky returns False, nothing is stored. Otherwise the name is
            ' cut to 20 characters, matching DelkyRetezcu.Nazev, so a 25-character name keeps its
            ' first 20.
            If Not MenimHodnotuPropertky(NameOf(Nazev), value) Then
                Exit Property
            End If
            If value IsNot Nothing Then
                value = Left(value, 20)
            End If
            Me(NameOf(Nazev)) = value
        End Set
    End Property
    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me(NameOf(Zmeneno))
        End Get
    End Property
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return colUzivatele.GetItem(Me(NameOf(Zmenil)))
        End Get
    End Property
#Region " Konrétní třída pro maximální délky jednotlivých řetězců "
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Nazev As Integer
            Get
                Return 20
            End Get
        End Property
    End Class
#End Region 'Konrétní třída pro maximální délky jednotlivých řetězců

#Region " Překladovací tabulka pro sloupce, jejichž název neodpovídá názvu property "
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        ' Maps the two foreign-key columns to the properties that expose them; any other column
        ' maps to a property of the same name, so "Nazev" gives {"Nazev"}.
        Select Case ColumnName
            Case "IDCenoveSkupiny"
                Return New String() {NameOf(CenovaSkupina)}
            Case "IDTypyPokoju"
                Return New String() {NameOf(TypPokoje)}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
#End Region 'Překladovací tabulka pro sloupce, jejichž název neodpovídá názvu property

#End Region 'Datové metody

End Class
