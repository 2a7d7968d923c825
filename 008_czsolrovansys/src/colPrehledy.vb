Imports cz.solrovan.common

''' <summary>
''' Sdílená kolekce přehledů (tabulka Prehledy); vestavěné přehledy se zápornými ID doplňuje
''' clsPrehled z resource.
''' </summary>
Public Class colPrehledy
    Inherits TableBasedCollection(Of clsPrehled, Int16)

    ''' <summary>
    ''' Wraps whichever table it is given; DejVsechnyPrehledy passes the shared one, so every
    ''' collection built there works on the same rows.
    ''' </summary>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

    ''' <summary>
    ''' Gives other code in the assembly the base class's shared table without going through a
    ''' collection.
    ''' </summary>
    Friend Shared ReadOnly Property MySharedDataTable As DataTable
        Get
            Return SharedDataTable
        End Get
    End Property

    Public Shared Function DejVsechnyPrehledy() As colPrehledy
        Return New colPrehledy(SharedDataTable)
    End Function

    ''' <summary>Kdy přihlášený uživatel přehled naposledy použil (tabulka PrehledyPouziti), Nothing když nikdy.</summary>
    Public Shared Function DejPosledniPouzitiPrehledu(ByVal IDPrehledy As Int16) As DateTime?
        Dim qp As New clsSQLDatabase.QueryParams
        qp.Parametry.Add(New clsSQLDatabase.DbTableType("IDPrehledy", "SmallInt", IDPrehledy))
        qp.Parametry.Add(New clsSQLDatabase.DbTableType("IDUzivatele", "SmallInt", clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
        ' MAX without GROUP BY returns one row even when nothing matches, with NULL in
        ' NaposledyPouzit, so a user who never used the view ends at the DBNull test; the Nothing
        ' and zero-row tests cover a query that returns no table or no rows.
        Dim DT As DataTable = clsSQLDatabase.GetDatabase("System").SQL("SELECT MAX(NaposledyPouzit) AS NaposledyPouzit FROM PrehledyPouziti WHERE IDPrehledy=@IDPrehledy AND IDUzivatele=@IDUzivatele", qp)
        If DT Is Nothing OrElse DT.Rows.Count = 0 OrElse IsDBNull(DT.Rows(0)("NaposledyPouzit")) Then Return Nothing
        Return CDate(DT.Rows(0)("NaposledyPouzit"))
    End Function
End Class
