Imports cz.solrovan.common
Imports cz.solrovan.controls
Imports Xunit

Namespace Controls

    ''' <summary>Strom provozů se zatržítky (usrProvozyViewModel): stav rodiče podle stavů dětí.</summary>
    Public Class OvladaceProvozyTests
        ''' <summary>Uzel bez provozu z databáze; pole, která plní konstruktor, naplní test.</summary>
        Private Shared Function Uzel(ID As Integer, ParamArray Deti As usrProvozyViewModel()) As usrProvozyViewModel
            ' GetUninitializedObject creates the view model without running its own constructor;
            ' the parameterless clsViewModelBase constructor is then run by reflection on the same
            ' instance.
            Dim u = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(usrProvozyViewModel)), usrProvozyViewModel)
            GetType(clsViewModelBase).GetConstructor(Type.EmptyTypes).Invoke(u, Nothing)
            ' The field is set to False explicitly because an uninitialized Boolean? would be
            ' Nothing, which the assertions below treat as the indeterminate state.
            GetType(usrProvozyViewModel).GetField("mIsChecked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(u, CType(False, Boolean?))
            u.ID = ID
            ' Children are linked both ways: the parent lists them in PodProvozy and each child
            ' points back through Parrent.
            u.PodProvozy = New List(Of usrProvozyViewModel)(Deti)
            For Each d In Deti
                d.Parrent = u
            Next
            Return u
        End Function

        <Fact>
        Public Sub RodicZatrzenehoANeurcitehoDiteteNeniZatrzeny()
            Dim B1 = Uzel(31), B2 = Uzel(32)
            Dim A = Uzel(2), B = Uzel(3, B1, B2)
            Dim P = Uzel(1, A, B)
            Dim Koren = Uzel(0, P)

            ' Only one of B's two children is checked, so B becomes indeterminate (Nothing), and
            ' P, whose children A and B then disagree, becomes indeterminate too; MyCheckedIDs
            ' from the root lists only the checked IDs 2 and 31.
            A.IsChecked = True
            B1.IsChecked = True

            Assert.Null(B.IsChecked)
            Assert.Null(P.IsChecked)
            Assert.Equal("2,31", Koren.MyCheckedIDs())
        End Sub
    End Class

End Namespace
