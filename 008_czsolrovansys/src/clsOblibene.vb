' Represents one favourite row of the Oblibene table on the System connection. GetLoadParams sets
' the table defaults, then UpravLoadParams narrows the initial load to rows whose Zmenil is the
' logged-in user. URL is rebuilt from the stored XML text. Both delete paths remove rows through
' SystemDB and then refresh the core's Oblibene collection.
Imports cz.solrovan.common

Public Class clsOblibene
    Inherits DataRowBasedObject

#Region "Objevování URL"
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
		MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		' This replaces the TOP 0 initial load from GetLoadParams with the current user's rows.
		' GetLoadParams calls this after setting its defaults, so the override is kept.
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Oblibene WHERE Zmenil=" & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID)
    End Sub
    Public Overrides ReadOnly Property URL As clsISKAMURL
        Get
            ' URLOkna is parsed again on every read, so the result always follows the stored text.
            Return clsISKAMURL.DeserializeXML(Me.URLOkna)
        End Get
    End Property
    Public Sub SmazMe()
        ' The row is deleted first, and only then does UpdateMe reload the shared collection from
        ' the database.
        SystemDB.SmazOblibne(Me)
        clsJadroISKAM.GetJadro.Oblibene.UpdateMe()
    End Sub
    Public Shared Sub SmazPodleURL(ByVal URL As clsISKAMURL)
        ' Deletes by URL, so no loaded item is needed.
        SystemDB.SmazOblibenePodleURL(URL)
        clsJadroISKAM.GetJadro.Oblibene.UpdateMe()
    End Sub
#End Region

#Region "Delky sloupcu"
	Private Shared ReadOnly mDelky As New DelkyRetezcu
	Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property URLOkna() As Integer
            Get
                Return 1000
            End Get
        End Property
	End Class
#End Region

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim res As New DataRowBasedObject.LoadParams
        With res
            .LoadCommandForAllMembers = "SELECT * FROM Oblibene WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Oblibene"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

            .ConnectionName = "System"
            .TableName = "Oblibene"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True

            .CollectionName = "colOblibene"
            ' Úprava parametrů
            Me.UpravLoadParams(res)
        End With
        Return res
    End Function
#Region "Konstruktory"
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property URLOkna() As String
        Get
            Return CStr(Me("URLOkna"))
        End Get
        Set(ByVal Value As String)
            ' When MenimHodnotuPropertky returns False, nothing is assigned and no truncation
            ' happens.
            If Not Me.MenimHodnotuPropertky("URLOkna", Value) Then Return
            ' Longer values are cut to the column limit: a 1200-character URL keeps its first 1000
            ' characters. Nothing is stored as it is.
            If Value IsNot Nothing Then Value = Left(Value, 1000)
            Me("URLOkna") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)> Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' The stored Short user ID is resolved through colUzivatele.
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

#End Region


End Class
