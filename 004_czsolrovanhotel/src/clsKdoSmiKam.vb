' Wraps one row of the KdoSmiKam table, which pairs a person type with a room type and stores a
' Boolean Hodnota, a start date Zacatek and an optional cancellation. GetLoadParams sets the table
' and connection. UpravLoadParams then builds both load queries from that table name and chooses
' an on-demand load whose initial query skips cancelled rows. Foreign keys are resolved through
' colTypyOsob, colTypyPokoju and colUzivatele, and the save query gets a call to
' dbo.PrepocetPoradnikyVolnaLuzka appended.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Public Class clsKdoSmiKam
    Inherits DataRowBasedObject

#Region " Úprava načítacích parametrů "
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        ' Overrides the SmallStatic value that GetLoadParams sets before calling this.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ' Relies on GetLoadParams setting TableName before this call; with "KdoSmiKam" this yields
        ' "SELECT * FROM KdoSmiKam WHERE Zruseno IS NULL".
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM " & LoadParams.TableName & " WHERE Zruseno IS NULL"
        ' Rebuilt from TableName, it equals the all-members query GetLoadParams already set, so
        ' for this table the value does not change.
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM " & LoadParams.TableName & " WHERE 1=1"
    End Sub
#End Region 'Úprava načítacích parametrů

#Region "Prasarny"
    Protected Overrides Sub AlterSaveQuery(SQL As System.Text.StringBuilder)
        ' Added after what the builder already holds, so the procedure runs at the end of the save
        ' batch with the logged-in user's ID passed through clsSQLDatabase.NotNull.
        SQL.AppendLine("EXECUTE dbo.PrepocetPoradnikyVolnaLuzka " & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
    End Sub
#End Region 'Prasarny

#Region " Datové metody "
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim LP As New LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM KdoSmiKam WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM KdoSmiKam"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LP.ConnectionName = "Hotel"
        LP.TableName = "KdoSmiKam"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colKdoSmiKam"
        ' Called last, so the values that UpravLoadParams sets replace those above.
        UpravLoadParams(LP)
        Return LP
    End Function
    ''' <summary>
    ''' Calling this directly gives an Obsolete warning; the message sends callers to the
    ''' collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub
    Public Overloads Property Hodnota As Boolean
        Get
            Return Me(NameOf(Hodnota))
        End Get
        Set(value As Boolean)
            ' When MenimHodnotuPropertky returns False, the new flag is not stored.
            If Not MenimHodnotuPropertky(NameOf(Hodnota), value) Then
                Exit Property
            End If
            Me(NameOf(Hodnota)) = value
        End Set
    End Property
    Public ReadOnly Property ID As Int16
        Get
            Return Me(NameOf(ID))
        End Get
    End Property
    ''' <summary>
    ''' The setter stores DBNull.Value for Nothing and the ID otherwise. The getter resolves the ID
    ''' through colTypyOsob.
    ''' </summary>
    Public Overloads Property TypOsoby As clsTypOsoby
        Get
            If Me("IDTypyOsob") Is Nothing Then
                Return Nothing
            Else
                Return colTypyOsob.GetItem(Me("IDTypyOsob"))
            End If
        End Get
        Set(value As clsTypOsoby)
            If value Is Nothing Then
                Me("IDTypyOsob") = DBNull.Value
            Else
                Me("IDTypyOsob") = value.ID
            End If
        End Set
    End Property
    Public Overloads Property TypPokoje As clsTypPokoje
        Get
            ' Stored as the room type's ID, or as DBNull for Nothing, and read back through
            ' colTypyPokoju. This setter and the other foreign-key setters skip the
            ' MenimHodnotuPropertky check that Hodnota, Zacatek and Zruseno use.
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
    Public Overloads Property UzivatelZrusil As clsUzivatel
        Get
            ' Same pattern for the cancelling user: DBNull for Nothing, otherwise the ID, resolved
            ' through colUzivatele.
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return colUzivatele.GetItem(Me("IDUzivateleZrusil"))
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
    Public Overloads Property Zacatek As Date
        Get
            Return Me(NameOf(Zacatek))
        End Get
        Set(value As Date)
            If Not MenimHodnotuPropertky(NameOf(Zacatek), value) Then
                Exit Property
            End If
            Me(NameOf(Zacatek)) = value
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
    Public Overloads Property Zruseno As Date?
        Get
            ' Nothing marks an active record, the only kind the initial load query returns.
            Return Me(NameOf(Zruseno))
        End Get
        Set(value As Date?)
            If Not MenimHodnotuPropertky(NameOf(Zruseno), value) Then
                Exit Property
            End If
            Me(NameOf(Zruseno)) = value
        End Set
    End Property
#Region " Překladovací tabulka pro sloupce, jejichž název neodpovídá názvu property "
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        ' Each ID column maps to the property that exposes its object; unlisted columns keep their
        ' own name, so "Zacatek" gives {"Zacatek"}.
        Select Case ColumnName
            Case "IDTypyOsob"
                Return New String() {NameOf(TypOsoby)}
            Case "IDTypyPokoju"
                Return New String() {NameOf(TypPokoje)}
            Case "IDUzivateleZrusil"
                Return New String() {NameOf(UzivatelZrusil)}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
#End Region 'Překladovací tabulka pro sloupce, jejichž název neodpovídá názvu property
#End Region 'Datové metody

End Class
