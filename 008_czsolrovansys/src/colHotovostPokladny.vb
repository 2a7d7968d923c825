Option Explicit On
Option Strict On

Imports cz.solrovan.common

''' <summary>
''' Collection of clsHotovostPokladny items keyed by Integer; its Shared functions return view-based
''' collections filtered to one terminal rather than instances of this class.
''' </summary>
Public Class colHotovostPokladny
    Inherits TableBasedCollection(Of clsHotovostPokladny, Integer)
    Public Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub
    Public Shared Function DejOperacePokladny(ByVal IDTerminaly As Short) As vcolHotovostPokladny
        Return New vcolHotovostPokladny(IDTerminaly)
    End Function
    ''' <summary>
    ''' Callers outside the assembly reach the view's Friend constructors only through these
    ''' functions.
    ''' </summary>
    Public Shared Function DejOperacePokladnyMezi(ByVal IDTerminaly As Short, ByVal Zacatek As DateTime, ByVal Konec As DateTime) As vcolHotovostPokladny
        ' Both bounds are narrowed by one second before filtering, e.g. 08:00:00–16:00:00
        ' becomes 08:00:01–15:59:59.
        Zacatek = Zacatek.AddSeconds(1)
        Konec = Konec.AddSeconds(-1)

        ' The view's filter is inclusive, so with 08:00:00–16:00:00 passed in, a row at 08:00:00
        ' or 16:00:00 is left out while 08:00:01 is kept.
        Return New vcolHotovostPokladny(IDTerminaly, Zacatek, Konec)
    End Function
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class

Partial Public Class vcolHotovostPokladny
    Inherits ViewBasedCollection(Of clsHotovostPokladny, Integer)

    ''' <summary>
    ''' The view holds one terminal's operations, with the newest Zadano first.
    ''' </summary>
    Friend Sub New(ByVal IDTerminaly As Short)
        ' The filter is built by concatenation, e.g. terminal 5 gives "IDTerminaly=5".
        MyBase.New("IDTerminaly=" & IDTerminaly, "Zadano DESC")
        Dim x = New colHotovostPokladny("IDTerminaly=" & clsSQLDatabase.NotNull(IDTerminaly))
    End Sub

    ''' <summary>
    ''' Operace jednoho terminálu zadané v období (obě meze včetně), nejnovější první.
    ''' </summary>
    Friend Sub New(ByVal IDTerminaly As Short, ByVal Zacatek As Date, ByVal Konec As Date)
        MyBase.New("IDTerminaly=" & IDTerminaly & " AND Zadano>=" & clsSQLDatabase.NotNullFiltr(Zacatek) & " AND Zadano<=" & clsSQLDatabase.NotNullFiltr(Konec), "Zadano DESC")
        ' The same terminal and range go to UpdateSharedTable as typed SmallInt and DateTime
        ' parameters, so its condition mirrors the view filter above.
        colHotovostPokladny.UpdateSharedTable("IDTerminaly=@IDTerminaly AND Zadano>=@Zacatek AND Zadano<=@Konec", New clsSQLDatabase.DbTableType("IDTerminaly", "SmallInt", IDTerminaly),
                                              New clsSQLDatabase.DbTableType("Zacatek", "DateTime", Zacatek), New clsSQLDatabase.DbTableType("Konec", "DateTime", Konec))
    End Sub
End Class
