' Wraps one row of the Dojezdnosti table as a clsDojezdnost linking a part of a municipality and a
' place with a number of minutes (PocetMinut) and points (Body). Body is derived: SaveMe
' recomputes it from PocetMinut through the system signaler just before saving, so a value set
' directly in Body does not survive a save. colDojezdnosti fetches the single record for a given
' part and place through SystemDB.
Imports cz.solrovan.common

Public Class clsDojezdnost
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        With LoadParams
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            ' Replaces the TOP 0 command from GetLoadParams with WHERE 0=1, which likewise returns
            ' the column layout and no rows.
            .LoadCommandForInitialLoad = "SELECT * FROM Dojezdnosti WHERE 0=1"
        End With
    End Sub

    ''' <summary>
    ''' Shared so the points for a minute count can be computed without an instance; the mapping
    ''' itself lives in the signaler's DejBodyZaDojezdnost.
    ''' </summary>
    Public Shared Function BodyZaDojezdnost(ByVal Minuty As Integer) As Integer
        Return clsSystemSignaler.GetSignaler.DejBodyZaDojezdnost(Minuty)
    End Function

    Public Overrides Sub SaveMe()
        ' Body is set before MyBase.SaveMe so the recomputed points are part of the saved row,
        ' e.g. PocetMinut 25 is saved with whatever DejBodyZaDojezdnost(25) returns.
        Body = BodyZaDojezdnost(PocetMinut)
        MyBase.SaveMe()
    End Sub

    Protected Overrides Function GetLoadParams() As LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM Dojezdnosti WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Dojezdnosti"
            .PrimaryKeyNameForQuery = "ID"

            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "System"
            .TableName = "Dojezdnosti"

            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True

            .CollectionName = "colDojezdnosti"
            UpravLoadParams(GetLoadParams)

        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public Property Body As Integer
        Get
            Return CInt(Me("Body"))
        End Get
        Set(ByVal value As Integer)
            If MenimHodnotuPropertky("Body", value) Then Me("Body") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property CastObce As clsCastObce
        Get
            If Me("IDCastiObce") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsCastObce, Integer).GetItem(CInt(Me("IDCastiObce")))
        End Get
        Set(ByVal value As clsCastObce)
            If value Is Nothing Then
                Me("IDCastiObce") = DBNull.Value
            Else
                Me("IDCastiObce") = value.ID
            End If
        End Set
    End Property

    Public Property DojezdnostiMisto As clsDojezdnostiMisto
        Get
            If Me("IDDojezdnostiMista") Is Nothing Then Return Nothing
            ' Places use Short keys, so the column goes through CShort before the shared lookup.
            Return TableBasedCollection(Of clsDojezdnostiMisto, Short).GetItem(CShort(Me("IDDojezdnostiMista")))
        End Get
        Set(ByVal value As clsDojezdnostiMisto)
            If value Is Nothing Then
                Me("IDDojezdnostiMista") = DBNull.Value
            Else
                Me("IDDojezdnostiMista") = value.ID
            End If
        End Set
    End Property

    Public Property PocetMinut As Integer
        Get
            Return CInt(Me("PocetMinut"))
        End Get
        Set(ByVal value As Integer)
            If MenimHodnotuPropertky("PocetMinut", value) Then Me("PocetMinut") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Foreign key columns are reported under the properties that expose the referenced
        ' objects; other columns keep their names.
        Select Case ColumnName
            Case "IDCastiObce"
                Return {"CastObce"}
            Case "IDDojezdnostiMista"
                Return {"DojezdnostiMisto"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

End Class

Public Class colDojezdnosti
    Inherits TableBasedCollection(Of clsDojezdnost, Integer)

    Public Shared Function DejDojezdnost(ByVal CastObce As clsCastObce, ByVal Misto As clsDojezdnostiMisto) As clsDojezdnost
        ' Returns one clsDojezdnost rather than a collection; the lookup for the pair is done by
        ' SystemDB.DejDojezdnost.
        Return SystemDB.DejDojezdnost(CastObce, Misto)
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub


End Class
