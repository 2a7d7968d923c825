Imports System.Collections.ObjectModel
Imports cz.solrovan.common

''' <summary>
''' Kolekce popisů Typy studia. Nelze z něj vkládat nové položky, protože se jedná o součást databáze.
''' </summary>
Public Class colTypyStudia
    ''' <summary>
    ''' Loaded once on first read of DejKolekci, even if empty, and never refreshed.
    ''' </summary>
    Private Shared mSeznam As ReadOnlyCollection(Of clsPopisEnumu(Of TypyStudia))

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Vrací kolekci hodnot Popisu Typů studia. Použije se pro naplnění comboboxů.
    ''' </summary>
    Public Shared ReadOnly Property DejKolekci() As ReadOnlyCollection(Of clsPopisEnumu(Of TypyStudia))
        Get
            If mSeznam Is Nothing Then
                Dim l As New List(Of clsPopisEnumu(Of TypyStudia))
                Dim sys_DT As DataTable = clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kTypyStudia ORDER BY Popis")

                For Each r As DataRow In sys_DT.Rows
                    ' The enum value is the character code of the first character of ID, e.g.
                    ' "A" gives 65; an empty ID throws.
                    l.Add(New clsPopisEnumu(Of TypyStudia)(CType(Asc(r.Item("ID")), TypyStudia), CStr(r.Item("Popis"))))
                Next

                mSeznam = l.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property

    ''' <summary>
    ''' Vrací popis k hodnotě enumerátoru.
    ''' </summary>
    Public Shared Function DejPopis(Hodnota As TypyStudia) As String
        ' Throws if two rows map to the same value; an unknown value returns an empty string.
        Dim x As clsPopisEnumu(Of TypyStudia) = (From r As clsPopisEnumu(Of TypyStudia) In DejKolekci Where r.ID = Hodnota).SingleOrDefault
        If Not x Is Nothing Then
            Return x.Popis
        Else
            Return ""
        End If
    End Function
End Class
