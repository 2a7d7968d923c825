' Gives access to the terminals held in the shared table. It offers lookup by SID, a singleton
' collection sorted by name, and cached views of terminals that are not cancelled or not assigned.
Imports System.Data.SqlClient
Imports cz.solrovan.common


Public Class colTerminaly
    Inherits TableBasedCollection(Of clsTerminal, Short)

    Shared Function DejTerminalDleSID(SID As String) As clsTerminal
        ' Linear scan over a fresh collection on the shared table; the first match is returned, or
        ' Nothing when none matches.
        For Each T As clsTerminal In New colTerminaly(SharedDataTable)
            If T.SID = SID Then Return T
        Next
        Return Nothing
    End Function
    Shared Function DejTerminalDleMACAdres(MACs As String()) As clsTerminal
        For Each T As clsTerminal In New colTerminaly(SharedDataTable)
            ' A terminal matches when its SID is among the given strings.
            If MACs.Contains(T.SID) Then Return T
        Next
        Return Nothing
    End Function
#Region "singleton"
    Shared ReadOnly mMyCollection As colTerminaly
    Shared Function DejVsechnyTerminaly() As colTerminaly
        Return mMyCollection
    End Function

    Shared Function DejNezruseneTerminaly() As vcolTerminaly
        Static nezrusene As New vcolTerminaly("Zruseno IS NULL", "Nazev")
        Return nezrusene
    End Function
    Shared Function DejNeprirazeneTerminaly() As vcolTerminaly
        Static neprirazene As New vcolTerminaly("IDProvozy IS NULL", "Nazev")
        Return neprirazene
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)

    End Sub

    Shared Sub New()
        ' Set before the singleton is built so that it already applies to the first load.
        LzeNacistZLokalni = True

        mMyCollection = New colTerminaly(SharedDataTable)
        SharedDataTable.DefaultView.Sort = "Nazev"
    End Sub

#End Region 'singleton
End Class 'colTerminaly
