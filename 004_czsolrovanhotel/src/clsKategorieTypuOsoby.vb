' Wraps one row of the KategorieTypuOsob table: a person-type category with a required name of up
' to 50 characters, a required abbreviation of up to 4, a cancellation date and the user who
' cancelled it. GetLoadParams fills in the table, connection and a SmallStatic load.
' UpravLoadParams then swaps in an on-demand load type and an initial query limited to rows that
' are not cancelled. The string setters truncate to the same lengths that DelkyRetezcu reports,
' and the cancelling user's key is resolved through colUzivatele.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Public Class clsKategorieTypuOsoby
    Inherits DataRowBasedObject

#Region " Úprava načítacích parametrů "
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' Called last from GetLoadParams, so this load type and initial query replace the ones set
        ' there. The all-members query still has no Zruseno filter, so only the initial load
        ' leaves out cancelled categories.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM KategorieTypuOsob WHERE Zruseno IS NULL ORDER BY Nazev"
    End Sub
#End Region 'Úprava načítacích parametrů

#Region " Validace "
    ''' <summary>
    ''' Vrátí pole těch vlastností objektu, které jsou povinné
    ''' </summary>
    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        Return New String() {NameOf(Nazev), NameOf(Zkratka)}
    End Function
#End Region 'Validace

    Public Overrides ReadOnly Property ToStringP As String
        Get
            If IsNew Then
                Return Roos.GRS(4521)
            Else
                Return Nazev
            End If
        End Get
    End Property

#Region " Datové metody "
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim LP As New LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM KategorieTypuOsob WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM KategorieTypuOsob"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LP.ConnectionName = "Hotel"
        LP.TableName = "KategorieTypuOsob"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colKategorieTypuOsob"
        UpravLoadParams(LP)
        Return LP
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub
    Public Overloads ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    ''' <summary>
    ''' The key is Int16, the same key type that colKategorieTypuOsob declares.
    ''' </summary>
    Public ReadOnly Property ID As Int16
        Get
            Return Me(NameOf(ID))
        End Get
    End Property
    <PopisParametru(1430)>
    Public Overloads Property UzivatelZrusil As clsUzivatel
        Get
            ' The setter stores DBNull for Nothing and the user ID otherwise; the getter checks
            ' the raw value before the colUzivatele lookup.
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
    Public Overloads Property Nazev As String
        Get
            Return Me(NameOf(Nazev))
        End Get
        Set(value As String)
            ' Returning early when MenimHodnotuPropertky answers False skips both truncation and
            ' storage.
            If Not MenimHodnotuPropertky(NameOf(Nazev), value) Then
                Exit Property
            End If
            If value IsNot Nothing Then
                ' Cut to 50 characters, the limit that DelkyRetezcu.Nazev reports.
                value = Left(value, 50)
            End If
            Me(NameOf(Nazev)) = value
        End Set
    End Property
    Public Overloads Property Zkratka As String
        Get
            Return Me(NameOf(Zkratka))
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky(NameOf(Zkratka), value) Then
                Exit Property
            End If
            If value IsNot Nothing Then
                ' Cut to 4 characters, so "ABCDE" is stored as "ABCD"; keep this in step with
                ' DelkyRetezcu.Zkratka.
                value = Left(value, 4)
            End If
            Me(NameOf(Zkratka)) = value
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
            ' A Nothing value marks an active category, because the initial load query takes only
            ' rows whose Zruseno is NULL.
            Return Me(NameOf(Zruseno))
        End Get
        Set(value As Date?)
            If Not MenimHodnotuPropertky(NameOf(Zruseno), value) Then
                Exit Property
            End If
            Me(NameOf(Zruseno)) = value
        End Set
    End Property

#Region " Konrétní třída pro maximální délky jednotlivých řetězců "
    Public Class DelkyRetezcu
        ''' <summary>
        ''' The constructor is Friend, so only this assembly creates the limits; the shared mDelky
        ''' instance serves every category.
        ''' </summary>
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka As Integer
            Get
                Return 4
            End Get
        End Property
        Public ReadOnly Property Nazev As Integer
            Get
                Return 50
            End Get
        End Property
    End Class
#End Region 'Konrétní třída pro maximální délky jednotlivých řetězců

#Region " Překladovací tabulka pro sloupce, jejichž název neodpovídá názvu property "
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            ' Lets the IDUzivateleZrusil column be reported as the UzivatelZrusil property; other
            ' columns keep their own name.
            Case "IDUzivateleZrusil"
                Return New String() {NameOf(UzivatelZrusil)}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
#End Region 'Překladovací tabulka pro sloupce, jejichž název neodpovídá názvu property

#End Region 'Datové metody

End Class
