''' <summary>
''' Keeps a collection of submenus, at most one per StylyPodmenu value, in ascending numeric order
''' of that value, and adds menu items to them. Every PridatDoPodmenu overload passes its call to
''' the string-group version with importance 0 or with an integer group converted through Roos.GRS.
''' That version ignores URLs whose Opravneni is False, creates the submenu if it is missing, and
''' builds a clsMenicko for it. VymazSkupinuPodmenu removes one group's items from the matching
''' submenus.
''' </summary>
Public Class clsHlavniMenu

    'objekty vedené, aby se zabránilo vícenásobnému přidávání objektu
    Private mPodmenu As ObjectModel.ObservableCollection(Of clsPodmenu)
    ''' <summary>
    ''' Created on first read, so callers never get Nothing.
    ''' </summary>
    Public ReadOnly Property Podmenu As ObjectModel.ObservableCollection(Of clsPodmenu)
        Get
            If mPodmenu Is Nothing Then
                mPodmenu = New ObjectModel.ObservableCollection(Of clsPodmenu)
            End If
            Return mPodmenu
        End Get
    End Property
    Public Sub New()
        ' The parameterless constructor sets DesignMode to True.
        Me.New(True)
    End Sub

    Private ReadOnly mDesignMode As Boolean
    Public ReadOnly Property DesignMode As Boolean
        Get
            Return mDesignMode
        End Get
    End Property

    'Dalo by se to odprasknout (optimalizovat) porovnáváním pouze nově se objevujícího, ale je tu pouze jeden klient = aplikační MenuBar
    Public Sub PridatDoPodmenu(Podmenu As clsPodmenu.StylyPodmenu, Skupina As String, URL As clsISKAMURL, Dulezitost As Integer)
        If Not URL.Opravneni Then
            Return
        Else
            ' The check for the submenu and its insertion run under one lock, so concurrent
            ' callers cannot create two submenus for the same style.
            SyncLock Me
                Dim P As clsPodmenu
                If Me.Podmenu.Where(Function(f) f.StylPodmenu = Podmenu).Count = 0 Then
                    'vytvořit
                    If Me.Podmenu.Count > 0 Then
                        Dim I As Integer
                        For I = 0 To Me.Podmenu.Count - 1
                            If CInt(Me.Podmenu(I).StylPodmenu) > CInt(Podmenu) Then
                                Exit For
                            End If
                        Next
                        Me.Podmenu.Insert(I, New clsPodmenu(Podmenu))
                    Else
                        Me.Podmenu.Add(New clsPodmenu(Podmenu))
                    End If
                    Dim d = URL.Popis
                End If
                ' The submenu now exists, whether it was found or just created, so First cannot
                ' fail.
                P = Me.Podmenu.Where(Function(f) f.StylPodmenu = Podmenu).First
                Dim M = New clsMenicko(P, Skupina, URL, Dulezitost)
            End SyncLock
        End If
    End Sub
    'Nutno hlídat kolizi strany GRS = generovaný řetězec na straně programátora s Dulezitost v rámci jedné skupiny
    Public Sub PridatDoPodmenu(Podmenu As clsPodmenu.StylyPodmenu, Skupina As Integer, URL As clsISKAMURL, Dulezitost As Integer)
        Me.PridatDoPodmenu(Podmenu, Roos.GRS(Skupina), URL, Dulezitost)
    End Sub
    Public Sub PridatDoPodmenu(Podmenu As clsPodmenu.StylyPodmenu, Skupina As String, URL As clsISKAMURL)
        Me.PridatDoPodmenu(Podmenu, Skupina, URL, 0)
    End Sub
    Public Sub PridatDoPodmenu(Podmenu As clsPodmenu.StylyPodmenu, Skupina As Integer, URL As clsISKAMURL)
        Me.PridatDoPodmenu(Podmenu, Roos.GRS(Skupina), URL, 0)
    End Sub
    Public Sub VymazSkupinuPodmenu(Podmenu As clsPodmenu.StylyPodmenu, Skupina As Integer)
        Dim TSkupina = Roos.GRS(Skupina)
        For Each P In Me.Podmenu
            If P.StylPodmenu = Podmenu Then
                Dim I As Integer = 0
                While I < P.Menicka.Count
                    If P.Menicka(I).Skupina = TSkupina Then
                        P.Menicka.RemoveAt(I)
                    Else
                        I += 1
                    End If
                End While
            End If
        Next
    End Sub

    Public Sub New(DesignMode As Boolean)
        mDesignMode = DesignMode
        If DesignMode Then
        End If
    End Sub
End Class
