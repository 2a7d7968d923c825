' Provides shared lookups for cards and a task entry for importing them. The chip-number and
' client lookups first search the already-loaded shared table for an uncancelled row. Only on a
' miss do they ask SystemDB, merge the returned rows with UpdateSharedTable, and resolve the card
' through GetItem. vColKarty is a view of uncancelled cards sorted by card number.
Option Explicit On
Option Strict On

Imports cz.solrovan.common

Public Class colKarty
    Inherits TableBasedCollection(Of clsKarta, Integer)

    ''' <summary>
    ''' Each access builds a new view instance.
    ''' </summary>
    Public Shared ReadOnly Property DejKarty As vColKarty
        Get
            Dim X As New vColKarty
            Return X
        End Get
    End Property
    Public Shared Function DejKartuDleCislaCipu(ByVal CisloCipu As String) As clsKarta
        ' When several uncancelled rows share the chip number, only the first one found is used.
        Dim DR = SharedDataTable.Select("CisloCipu=" & clsSQLDatabase.NotNullFiltr(CisloCipu) & " AND Zruseno IS NULL")
        If DR.Length > 0 Then Return GetItem(CInt(DR(0)("ID")))
        Dim DT = SystemDB.KartyDleCislaCipu(CisloCipu)
        If DT.Rows.Count > 0 Then
            UpdateSharedTable(DT)
            Return GetItem(CInt(DT.Rows(0)("ID")))
        End If
        Return Nothing
    End Function
    Public Shared Function DejKartuDleKlienta(ByVal IDKlient As Integer) As clsKarta
        ' A client with several uncancelled cards gets whichever matching row comes first.
        Dim DR = SharedDataTable.Select("IDKlienti=" & clsSQLDatabase.NotNullFiltr(IDKlient) & " AND Zruseno IS NULL")
        If DR.Length > 0 Then Return GetItem(CInt(DR(0)("ID")))
        Dim DT = SystemDB.KartaKlienta(IDKlient)
        If DT.Rows.Count > 0 Then
            UpdateSharedTable(DT)
            Return GetItem(CInt(DT.Rows(0)("ID")))
        End If
        Return Nothing
    End Function
    Public Shared Function DejRandomKartu() As clsKarta
        Dim ID = SystemDB.DejRandomKartu
        ' Returns Nothing when SystemDB gives no ID.
        If ID IsNot Nothing Then Return GetItem(CInt(ID))
        Return Nothing
    End Function
    Public Shared Sub ImportujKarty(ByVal Log As clsUlohaProvedena)
        ' Failures do not propagate: the log status is raised by one, and the stack trace of the
        ' inner exception, or of the exception itself when there is none, is written to the log.
        Try
            SystemDB.ImportujKarty(Log.UlohaLogy.ID)
        Catch ex As Exception
            Log.Status += 1
            Log.VlozZaznam("Nastala vyjímka v úloze: " & vbNewLine)
            Log.VlozZaznam(If(ex.InnerException, ex).StackTrace)
        End Try
    End Sub
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
Public Class vColKarty
    Inherits ViewBasedCollection(Of clsKarta, Integer)
    ''' <summary>
    ''' Friend, so code outside the assembly gets views through colKarty.DejKarty.
    ''' </summary>
    Friend Sub New()
        MyBase.New("Zruseno IS NULL", "CisloKarty")
    End Sub
End Class
