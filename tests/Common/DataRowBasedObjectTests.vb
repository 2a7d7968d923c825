Imports System.Data
Imports cz.solrovan.common
Imports Xunit

Namespace TestyCommon

    ''' <summary>Řádek tabulky Testy, jak ho program mapuje na objekt.</summary>
    Public Class clsTestRadek
        Inherits DataRowBasedObject

        ''' <summary>
        ''' HasColumnZmenil and HasColumnZmeneno are set here. The save queries in these tests are
        ''' expected to write the logged-in user's ID to Zmenil and GetDate() to Zmeneno.
        ''' </summary>
        Protected Overrides Function GetLoadParams() As LoadParams
            Dim ret As LoadParams
            ret.TableName = "Testy"
            ret.ConnectionName = "Test"
            ret.LoadCommandForAllMembers = "SELECT * FROM Testy WHERE 1=1"
            ret.PrimaryKeyNameForQuery = "ID"
            ret.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            ret.HasColumnZmenil = True
            ret.HasColumnZmeneno = True
            ret.HasValue = True
            Return ret
        End Function
    End Class

    Public Class colTestRadky
        Inherits TableBasedCollection(Of clsTestRadek, Integer)
        ''' <summary>
        ''' The collection is built from whatever rows the given table holds.
        ''' </summary>
        Public Sub New(DT As DataTable)
            MyBase.New(DT)
        End Sub
    End Class

    ''' <summary>Tentýž řádek nad vlastní sdílenou tabulkou, pro kolekci nad jejím pohledem.</summary>
    Public Class clsTestPohledRadek
        Inherits clsTestRadek
    End Class

    Public Class vcolTestPohled
        Inherits ViewBasedCollection(Of clsTestPohledRadek, Integer)
        Public Sub New(RowFilter As String)
            ' The filter uses DataTable expression syntax, as in Castka IS NOT NULL.
            MyBase.New(RowFilter, "ID")
        End Sub
    End Class

    Public Class DataRowBasedObjectTests

        ''' <summary>
        ''' This shared initialiser runs Inicializuj once before the first test of this class, so
        ''' the shared table exists whichever test runs first.
        ''' </summary>
        Private Shared ReadOnly mInit As Boolean = Inicializuj()

        ''' <summary>Sdílená tabulka z XML, jako ji plní InitCollection v sys.</summary>
        Private Shared mXML As String

        ''' <summary>Řádky sdílené tabulky s danými ID (kolekce se staví z načtených řádků).</summary>
        Private Shared Function Radky(ParamArray IDs() As Integer) As DataTable
            ' Each call parses a fresh table from the XML, so deleting rows here leaves the shared
            ' table untouched.
            Dim dt = clsSQLDatabase.TableFromXML(mXML, "Testy")
            ' Select() returns an array, so rows can be deleted while looping over it.
            ' AcceptChanges then removes the deleted rows for good instead of keeping them in the
            ' Deleted state.
            For Each r In dt.Select().Where(Function(x) Not IDs.Contains(CInt(x("ID"))))
                r.Delete()
            Next
            dt.AcceptChanges()
            Return dt
        End Function

        Private Shared Function Inicializuj() As Boolean
            Dim dt As New DataTable("Testy")
            dt.Columns.Add("ID", GetType(Integer))
            dt.Columns.Add("Jmeno", GetType(String))
            dt.Columns.Add("Castka", GetType(Decimal))
            dt.Columns.Add("Zmenil", GetType(Integer))
            dt.Columns.Add("Zmeneno", GetType(Date))
            ' Row 2 has no Castka, which the view filter test relies on. Row 3 has an apostrophe
            ' for the quoting tests.
            dt.Rows.Add(1, "Eva", 10D, 5, #1/2/2024#)
            dt.Rows.Add(2, "Petr", DBNull.Value, 5, #1/2/2024#)
            dt.Rows.Add(3, "O'Brien", 1.5D, 5, #1/2/2024#)
            Dim sw As New IO.StringWriter
            ' Writing the schema along with the data keeps the column types when the XML is read
            ' back.
            dt.WriteXml(sw, XmlWriteMode.WriteSchema)
            mXML = sw.ToString
            ' The shared table is a separate copy parsed from the same XML, not the table written
            ' out above.
            TableBasedCollection(Of clsTestRadek, Integer).SetSharedTable(clsSQLDatabase.TableFromXML(mXML, "Testy"))
            Return True
        End Function

        ''' <summary>SQL s přihlášeným uživatelem 7 (Zmenil); sdílené nastavení se pak vrátí.</summary>
        Private Shared Function DejSaveQuery(o As clsTestRadek) As String
            Dim Puvodni = clsGlobalParams.GetParams.IDPrihlasenehoUzivatele
            ' IDPrihlasenehoUzivatele is shared state, so it is restored in Finally even if
            ' SaveQuery throws.
            clsGlobalParams.GetParams.IDPrihlasenehoUzivatele = 7
            Try
                Return o.SaveQuery()
            Finally
                clsGlobalParams.GetParams.IDPrihlasenehoUzivatele = Puvodni
            End Try
        End Function

        <Fact>
        Public Sub RadekSeCteAPiseVychozimIndexeremAUpdateObsahujeZmenu()
            Dim o = TableBasedCollection(Of clsTestRadek, Integer).GetItem(1)
            ' GetItem returns the same instance for the same key.
            Assert.Same(o, TableBasedCollection(Of clsTestRadek, Integer).GetItem(1))
            Assert.Equal("Eva", o("Jmeno"))
            Assert.False(o.HasChanged)

            o("Jmeno") = "Jana"
            Assert.True(o.HasChanged)
            ' OriginalPropertyValue keeps the loaded value while the current value changes.
            Assert.Equal("Eva", o.OriginalPropertyValue("Jmeno"))
            Dim sql = DejSaveQuery(o)
            Assert.Contains("SET @ID=1", sql)
            Assert.Contains("UPDATE [Testy]", sql)
            Assert.Contains("Jmeno = N'Jana'", sql)
            Assert.Contains("Zmenil=7", sql)
            Assert.Contains("Zmeneno=GetDate()", sql)
            Assert.Contains("WHERE ID=@ID;", sql)
            ' Only changed columns go into the UPDATE, so Castka stays out. Zmenil and Zmeneno are
            ' added alongside the change.
            Assert.DoesNotContain("Castka", sql)

            ' Vrácení původní hodnoty změnu zruší a není co ukládat.
            o("Jmeno") = "Eva"
            Assert.False(o.HasChanged)
            ' With no change left, SaveQuery returns an empty string. Reverting also leaves shared
            ' row 1 as the other tests expect it.
            Assert.Equal("", o.SaveQuery())
        End Sub

        <Fact>
        Public Sub NullAApostrofVUpdatu()
            Dim o = TableBasedCollection(Of clsTestRadek, Integer).GetItem(3)
            o("Castka") = Nothing
            o("Jmeno") = "D'Arcy"
            Dim sql = DejSaveQuery(o)
            ' Nothing becomes NULL, and the apostrophe in D'Arcy is doubled.
            Assert.Contains("Castka = NULL", sql)
            Assert.Contains("Jmeno = N'D''Arcy'", sql)
            ' Restoring the loaded values clears HasChanged and leaves shared row 3 as it was.
            o("Castka") = 1.5D
            o("Jmeno") = "O'Brien"
            Assert.False(o.HasChanged)
        End Sub

        <Fact>
        Public Sub NovaPolozkaDavaInsertBezPrazdnychSloupcu()
            Dim n = TableBasedCollection(Of clsTestRadek, Integer).GetNewItem()
            Assert.True(n.IsNew)
            n("Jmeno") = "Nový"
            Dim sql = DejSaveQuery(n)
            ' The empty columns, ID and Castka, are left out of the INSERT, and the new key comes
            ' back through SCOPE_IDENTITY.
            Assert.Contains("INSERT INTO [Testy] (Jmeno,Zmenil,Zmeneno)", sql)
            Assert.Contains("VALUES (N'Nový',7,GetDate())", sql)
            Assert.Contains("SET @ID=SCOPE_IDENTITY()", sql)
            Assert.DoesNotContain("IDENTITY_INSERT", sql)
        End Sub

        <Fact>
        Public Sub NovaPolozkaSeZadanymIDNahradiRadek()
            Dim n = TableBasedCollection(Of clsTestRadek, Integer).GetNewItem()
            ' Giving a new item an explicit ID switches the save to identity insert. The query
            ' first deletes any existing row with that ID.
            n("ID") = 42
            n("Jmeno") = "X"
            Dim sql = DejSaveQuery(n)
            Assert.Contains("SET IDENTITY_INSERT [Testy] ON", sql)
            Assert.Contains("DELETE FROM [Testy] WHERE ID=42", sql)
            Assert.Contains("SET IDENTITY_INSERT [Testy] OFF", sql)
        End Sub

        <Fact>
        Public Sub KolekceZTabulkyVraciSdileneObjekty()
            ' The table holds only rows 2 and 1, in that order. The collection is expected to hold
            ' the shared objects, looked up by key.
            Dim col As New colTestRadky(Radky(2, 1))
            Assert.Equal(2, col.Count)
            Assert.Same(TableBasedCollection(Of clsTestRadek, Integer).GetItem(2), col(2))
            Assert.Equal("Petr", col(2)("Jmeno"))
            Assert.True(col.Contains(TableBasedCollection(Of clsTestRadek, Integer).GetItem(1)))
        End Sub

        <Fact>
        Public Sub PohledUkazujePridanyRadekASmazanyVynecha()
            Dim dt = clsSQLDatabase.TableFromXML(mXML, "Testy")
            ' clsTestPohledRadek gets its own shared table, so this test can add and delete rows
            ' without touching the one used by clsTestRadek.
            TableBasedCollection(Of clsTestPohledRadek, Integer).SetSharedTable(dt)
            Dim v As New vcolTestPohled("Castka IS NOT NULL")
            Assert.Equal({1, 3}, v.Select(Function(o) CInt(o.ID)).ToArray)
            ' The view follows later changes to the table. Row 4 passes the filter and row 1 drops
            ' out once deleted, so the count stays at 2.
            dt.Rows.Add(4, "Nový", 2D, 5, #1/3/2024#)
            dt.Rows.Find(1).Delete()
            Assert.Equal(2, v.Count)
            Assert.Equal({3, 4}, v.Select(Function(o) CInt(o.ID)).ToArray)
        End Sub

        <Fact>
        Public Sub ZaskrtnutaKolekceVraciIDZaskrtnutych()
            Dim ch As New TableBasedCheckedCollection(Of clsTestRadek, Integer)(New colTestRadky(Radky(1, 2, 3)))
            Assert.Equal("", ch.GetCheckedIDs)
            ' Checked IDs are read back in collection order, 1 then 3, not in the order assigned.
            ' With none checked, GetCheckedIDs gives an empty string.
            ch.CheckedIDs = {3, 1}
            Assert.Equal({1, 3}, ch.CheckedIDs)
            Assert.Equal("1,3", ch.GetCheckedIDs)
        End Sub
    End Class
End Namespace
