' Wraps one row of the PodKontaPrevody table, a transfer of an amount between two account types
' for a client. GetLoadParams sets up how the shared collection of these rows is loaded, and then
' lets UpravLoadParams adjust those settings. The properties read columns of the row and resolve
' ID columns to objects through other collections. TranslateColumnNameToProperty maps each ID
' column to the property that exposes it.
Imports cz.solrovan.common
Public Class clsPodKontaPrevod
    Inherits common.DataRowBasedObject
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' Joins the source and target account type names, the amount and the client text,
            ' separated by " | ".
            Return TypKontaZdroj.Nazev & " => " & TypKontaCil.Nazev & " | " & Castka.ToString("# ##0.00") & " | " & Klient.ToStringP
        End Get
    End Property
    Public Overrides ReadOnly Property ToStringPvP() As String
        Get
            Return Roos.GRS(3681) & ToStringP
        End Get
    End Property
    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        Dim LoadParams As New common.DataRowBasedObject.LoadParams

        LoadParams.LoadCommandForAllMembers = "SELECT * FROM PodKontaPrevody WHERE 1=1"
        ' TOP 0 returns the table's columns but no rows, so the initial load gets only the
        ' structure.
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PodKontaPrevody"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.ConnectionName = "System"
        LoadParams.TableName = "PodKontaPrevody"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colPodKontaPrevody"

        ' Runs after all the defaults are set, so any change it makes to these settings wins.
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property Castka() As Decimal
        Get
            Return CDec(Me("Castka"))
        End Get
    End Property
    Public ReadOnly Property Datum() As Date
        Get
            Return CDate(Me("Datum"))
        End Get
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property
    Public ReadOnly Property Klient() As clsKlient
        Get
            ' CInt(Nothing) gives 0 in VB, so without this check a row with no client would look
            ' up client 0 instead of returning Nothing.
            If Me("IDKlienti") Is Nothing Then Return Nothing
            Return colKlienti.GetItem(CInt(Me("IDKlienti")))
        End Get
    End Property
    ''' <summary>
    ''' Podobně jako u zdroje.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PopisParametru(3683)> _
    Public ReadOnly Property TypKontaCil() As clsTypKonta
        Get
            ' Same guard as for the client, here with a Short key for the target account type.
            If Me("IDTypyKontCil") Is Nothing Then Return Nothing
            Return colTypyKont.GetItem(CShort(Me("IDTypyKontCil")))
        End Get
    End Property
    ''' <summary>
    ''' Podle voleb lze upravit popis.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PopisParametru(3678)> _
    Public ReadOnly Property TypKontaZdroj() As clsTypKonta
        Get
            ' Same guard, with a Short key for the source account type.
            If Me("IDTypyKontZdroj") Is Nothing Then Return Nothing
            Return colTypyKont.GetItem(CShort(Me("IDTypyKontZdroj")))
        End Get
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property
    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property
    ''' <summary>
    ''' An ID column is reported under the name of the object property it feeds. Every other column
    ''' keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName

            Case "IDKlienti"
                Return New String() {"Klient"}

            Case "IDTypyKontCil"
                Return New String() {"TypKontaCil"}

            Case "IDTypyKontZdroj"
                Return New String() {"TypKontaZdroj"}

            Case Else

                Return New String() {ColumnName}

        End Select
    End Function
End Class
