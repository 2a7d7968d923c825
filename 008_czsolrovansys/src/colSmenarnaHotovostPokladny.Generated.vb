' Gives keyed collections of exchange-office till cash records. The view collection is limited to
' one terminal, newest first, and refreshes the shared table with the same terminal filter.
Option Strict On

Imports cz.solrovan.common

''' <summary>Kolekce [clsSmenarnaHotovostPokladny.<see cref="clsSmenarnaHotovostPokladny"></see>].</summary>
Public Class colSmenarnaHotovostPokladny
    Inherits common.TableBasedCollection(Of clsSmenarnaHotovostPokladny, Integer)

    ''' <summary>
    ''' Each call creates a new view for the given terminal.
    ''' </summary>
    Public Shared Function DejHotovostiPokladnyTerminalu(IDTerminaly As Short) As vcolSmenarnaHotovostPokladny
        Return New vcolSmenarnaHotovostPokladny(IDTerminaly)
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolSmenarnaHotovostPokladny
    Inherits common.ViewBasedCollection(Of clsSmenarnaHotovostPokladny, Integer)

    Friend Sub New(IDTerminaly As Short)
        ' Filters by terminal and sorts by Zadano descending. The shared table is then refreshed
        ' for that terminal so the view's items can be resolved.
        MyBase.New("IDTerminaly=" & clsSQLDatabase.NotNull(IDTerminaly), "Zadano DESC")
        ' Update mapování hodnot
        common.TableBasedCollection(Of clsSmenarnaHotovostPokladny, Integer).UpdateSharedTable("IDTerminaly=" & clsSQLDatabase.NotNull(IDTerminaly))
    End Sub

End Class
