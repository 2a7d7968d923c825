' Builds SQL Server connection strings from a lazily loaded, shared table of connection rows keyed
' by Int16. Each row belongs to test or production mode: the DataSource and Credentials rows
' supply the server and user, and the rows not flagged special are catalogs matched to a database
' enum. DejConnectionString joins these three rows for one mode, while DejConnectionStringNL uses
' the not-logged-in credentials. The default mode comes from clsJadroISKAM.GetJadro.TestMode.
Imports cz.solrovan.common.extensions
Imports cz.solrovan.common


Public Class colPripojeni
    Inherits TableBasedCollection(Of clsPripojeni, Int16)

    ' The table is read on first use, not in the shared constructor: DejConnectionStringNL must
    ' work before the System connection that reads it exists.
    Private Shared ReadOnly mMyCollection As New Lazy(Of colPripojeni)(Function() New colPripojeni(SharedDataTable()))

    ''' <summary>
    ''' Runs once, before any shared member is used, so the flag is set before the lazy table is
    ''' first read.
    ''' </summary>
    Shared Sub New()
        LzeNacistZLokalni = True
    End Sub


    Public Overloads Shared Function DataSource(ByVal Test As Boolean) As clsPripojeni
        ' Returns Nothing when no row matches, and throws if two rows of the same mode share the
        ' name.
        Return mMyCollection.Value.SingleOrDefault(Function(f) f.Test = Test AndAlso f.ParamDecoded = "DataSource")
    End Function


    Public Overloads Shared Function Credentials(ByVal Test As Boolean) As clsPripojeni
        Return mMyCollection.Value.SingleOrDefault(Function(f) f.Test = Test AndAlso f.ParamDecoded = "Credentials")
    End Function


    Public Overloads Shared Function Catalogs(ByVal Test As Boolean) As IEnumerable(Of clsPripojeni)
        ' A deferred query over the rows of one mode that are not flagged special, evaluated again
        ' on each enumeration.
        Return mMyCollection.Value.Where(Function(p) p.Test = Test AndAlso p.IsSpecial = False)
    End Function

    Private Overloads Shared Function dejPripojeni(ByVal Pripojeni As clsPripojeni.DatabazeEnum) As clsPripojeni
        ' A row matches when its decoded name equals the enum member name, e.g. System matches
        ' "System".
        Return dejPripojeni(Pripojeni, clsJadroISKAM.GetJadro.TestMode)
    End Function

    Private Overloads Shared Function dejPripojeni(ByVal Pripojeni As clsPripojeni.DatabazeEnum, ByVal TestMode As Boolean) As clsPripojeni
        ' The same SingleOrDefault rule applies: a missing catalog gives Nothing, and a duplicate
        ' for one mode throws.
        Return Catalogs(TestMode).SingleOrDefault(Function(f) f.Databaze = Pripojeni)
    End Function

    Public Shared Function DejConnectionString(Pripojeni As clsPripojeni.DatabazeEnum) As String
        Return DejConnectionString(Pripojeni, clsJadroISKAM.GetJadro.TestMode)
    End Function


    Public Shared Function DejConnectionString(Pripojeni As clsPripojeni.DatabazeEnum, TestMode As Boolean) As String
        Dim lTestMode = TestMode
        Dim lPripojeni = dejPripojeni(Pripojeni, lTestMode)

        ' An unknown catalog gives an empty string rather than an exception.
        If lPripojeni Is Nothing Then Return ""

        ' Local always targets the local SQL Express instance, so the DataSource and Credentials
        ' rows are unused; for example, catalog X in test mode becomes Initial Catalog=X_Demo.
        If Pripojeni = clsPripojeni.DatabazeEnum.Local Then Return "Data Source=.\SQLExpress;Initial Catalog=" & lPripojeni.ValueDecoded & IIf(lTestMode, "_Demo", "") & ";User ID=" & clsPripojeni.LocalCredentials
        ' Server, catalog and user all come from rows of the same mode.
        Return "Data Source=" & DataSource(lTestMode).ValueDecoded & ";Initial Catalog=" & lPripojeni.ValueDecoded & ";User ID=" & Credentials(lTestMode).ValueDecoded
    End Function


    Public Shared Function DejConnectionStringNL(ByVal Pripojeni As clsPripojeni.DatabazeEnum) As String
        Dim lTestMode = clsJadroISKAM.GetJadro.TestMode

        ' Local takes its catalog from LocalCatalog, so it needs no table read.
        If Pripojeni = clsPripojeni.DatabazeEnum.Local Then Return "Data Source=.\SQLExpress;Initial Catalog=" & clsPripojeni.LocalCatalog & IIf(lTestMode, "_Demo", "") & ";User ID=" & clsPripojeni.NotLoggedCredentials
        If Pripojeni = clsPripojeni.DatabazeEnum.System Then
            ' Before the Pripojeni table is loaded, the server and catalog come from the program's
            ' settings (the test server when one is set).
            If clsPripojeni.ActualServerName <> "" And clsPripojeni.SystemCatalog <> "" Then
                Return "Data Source=" & clsPripojeni.ActualServerName & ";Initial Catalog=" & clsPripojeni.SystemCatalog & ";User ID=" & clsPripojeni.NotLoggedCredentials
            End If
            ' This branch reads the table, which loads the lazy collection on first use.
            Return "Data Source=" & DataSource(lTestMode).ValueDecoded & ";Initial Catalog=" & dejPripojeni(Pripojeni).ValueDecoded & ";User ID=" & clsPripojeni.NotLoggedCredentials
        Else
            ' Only Local and System have a not-logged-in form.
            Return ""
        End If

    End Function

    ''' <summary>
    ''' The lazy field calls this with SharedDataTable().
    ''' </summary>
    Public Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
