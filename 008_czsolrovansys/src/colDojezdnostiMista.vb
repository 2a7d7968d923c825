' Collection of clsDojezdnostiMisto objects keyed by Short, with one shared instance built from
' the shared table.
Imports cz.solrovan.common

Public Class colDojezdnostiMista : Inherits common.TableBasedCollection(Of clsDojezdnostiMisto, Short)

#Region "Konstruktory"
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
    Private Shared ReadOnly mMyCollection As colDojezdnostiMista = New colDojezdnostiMista(TableBasedCollection(Of clsDojezdnostiMisto, Short).SharedDataTable)
#End Region

#Region "Public shared methods"
    Public Shared Function DejDojezdnostiMista() As colDojezdnostiMista
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Points are derived from the minutes here, so callers pass only the minutes.
    ''' </summary>
    Public Shared Sub UlozDojezdnostMisto(ByVal CastObce As clsCastObce, ByVal Misto As clsDojezdnostiMisto, ByVal Minuty As Decimal)
        SystemDB.UlozDojezdnost(CastObce, Misto, Minuty, clsDojezdnost.BodyZaDojezdnost(Minuty))
    End Sub
#End Region
End Class
