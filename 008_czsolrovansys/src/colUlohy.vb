''' <summary>
''' Keeps a registry of the tasks the running program offers. PridejUlohu finds a task by name in
''' the shared Ulohy table and inserts and saves it when it is missing. It then adds the task to the
''' shared mUlohy collection and attaches its delegate and hidden flag, which live only in memory.
''' Two shared collections wrap the same shared DataTable: mMyCollection serves name lookups, and
''' mUlohy holds the registered tasks that DejUlohy returns. Hidden tasks are registered only when
''' the logged-in user is remote or a job worker.
''' </summary>
Public Class colUlohy : Inherits common.TableBasedCollection(Of clsUloha, Short)

    ''' <summary>
    ''' Slouží při volání PridejUlohu(NazevUlohy, AkceUlohy)
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colUlohy(common.TableBasedCollection(Of clsUloha, Short).SharedDataTable)

    Public Class VlastnostiUlohy
        Private ReadOnly mNazev As String
        Private ReadOnly mUloha As Action(Of clsUlohaProvedena)
        Private ReadOnly mSkryta As Boolean
        Private Sub New()
        End Sub
        ''' <summary>
        ''' This is the only public way to build the object, and all three values are fixed from
        ''' then on.
        ''' </summary>
        Public Sub New(ByVal Nazev As String, ByVal Uloha As Action(Of clsUlohaProvedena), ByVal Skryta As Boolean)
            mNazev = Nazev
            mUloha = Uloha
            mSkryta = Skryta
        End Sub
        Public ReadOnly Property Nazev As String
            Get
                Return mNazev
            End Get
        End Property
        Public ReadOnly Property Uloha As Action(Of clsUlohaProvedena)
            Get
                Return mUloha
            End Get
        End Property
        Public ReadOnly Property Skryta As Boolean
            Get
                Return mSkryta
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Přidá úlohu, pokud ještě neexistuje a provede aktualizaci názvu, pokud se lišší.
    ''' Nevyřeší ale případ, kdy by se lišil pouze název.
    ''' </summary>
    Public Shared Sub PridejUlohu(ByVal Uloha As VlastnostiUlohy)
        ' A hidden task is skipped for any other user, so for them it never reaches mUlohy and no
        ' row is created.
        If Uloha.Skryta AndAlso Not clsJadroISKAM.GetJadro.PrihlasenyUzivatel.IsRemote _
            AndAlso Not clsJadroISKAM.GetJadro.PrihlasenyUzivatel.IsJobworker Then
            Exit Sub
        End If

        Dim U As clsUloha = DejUlohu(Uloha.Nazev)
        If U Is Nothing Then
            'pokud neexistuje, tak ji tu vložím.
            U = GetNewItem()
            ' The new row gets only its name before saving, and every other column is left to
            ' GetNewItem's defaults.
            U.Nazev = Uloha.Nazev
            U.SaveMe()
        Else
            If U.Nazev <> Uloha.Nazev Then
                U.Nazev = Uloha.Nazev
                U.SaveMe()
            End If
        End If

        'k existující pouze navážeme metodu k provedení
        mUlohy.Add(U)
        ' Delegate and hidden flag are not stored in the row, so they must be attached each time
        ' the program registers the task.
        U.Delegat = Uloha.Uloha
        U.Skryta = Uloha.Skryta
    End Sub

    ''' <summary>
    ''' Přidání úlohy
    ''' </summary>
    Public Shared Sub PridejUlohu(ByVal Nazev As String, ByVal Uloha As Action(Of clsUlohaProvedena))
        ' A name-only registration is never hidden, so it is never skipped.
        PridejUlohu(New VlastnostiUlohy(Nazev, Uloha, False))
    End Sub

    Private Shared ReadOnly mUlohy As New colUlohy(common.TableBasedCollection(Of clsUloha, Short).SharedDataTable)

    Public Shared Function DejUlohy() As colUlohy
        Return mUlohy
    End Function

    Public Shared Function DejUlohu(ByVal Nazev As String) As clsUloha
        ' SingleOrDefault gives Nothing when no task has this name and throws when more than one
        ' does.
        Return (From U As clsUloha In mMyCollection Where U.Nazev = Nazev).SingleOrDefault
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
