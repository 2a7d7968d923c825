' Builds filtered views of users sorted by Zrus, Prijmeni, Jmeno and Login, either by user group
' or by a caller-supplied filter, and each constructor can start a background load of users with
' Zrus=1.
Imports cz.solrovan.common
Public Class vcolUzivatele
    Inherits ViewBasedCollection(Of clsUzivatel, Short)

    ''' <summary>
    ''' With IZruseni True the filter keeps every user of the group; False appends " AND Zrus=0", so
    ''' users with Zrus set are left out.
    ''' </summary>
    Friend Sub New(ByVal IDUzivateleSkupiny As Short, ByVal IZruseni As Boolean)
        MyBase.New("IDUzivateleSkupiny=" & cz.solrovan.common.clsSQLDatabase.NotNullFiltr(IDUzivateleSkupiny) & If(IZruseni, "", " AND Zrus=0"), "Zrus, Prijmeni, Jmeno, Login")
        Static asc As Boolean = True
        If asc Then
            asc = False
            ' The load runs on a logged background thread and its result is discarded.
            clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                          Dim abc = New colUzivatele("Zrus=1")
                                                      End Sub)
        End If
    End Sub


    Friend Sub New(ByVal Filtr As String)
        MyBase.New(Filtr, "Zrus, Prijmeni, Jmeno, Login")
        Static asc As Boolean = True
        If asc Then
            asc = False
            clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                          Dim abc = New colUzivatele("Zrus=1")
                                                      End Sub)
        End If
    End Sub
End Class
