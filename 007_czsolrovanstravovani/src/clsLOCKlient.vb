' Wraps rows of LOCKlienti as client objects with a first name, a surname and an account balance.
' UpravLoadParams switches the load to SmallStatic with an unrestricted SELECT, so the whole table
' is loaded at start. The computed JmenoAPrijmeni property joins the two names. The
' OnPropertyChanged override keeps it in step by raising its own change notice whenever either
' name changes. DelkyRetezcu gives 50-character limits, and the Jmeno setter enforces that limit
' by cutting longer input.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsLOCKlient
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCKlienti WHERE 1=1"
    End Sub

    ''' <summary>
    ''' Joined with a single space, so "X" and "Y" give "X Y".
    ''' </summary>
    Public ReadOnly Property JmenoAPrijmeni As String
        Get
            Return Jmeno & " " & Prijmeni
        End Get
    End Property

    ''' <summary>
    ''' Raises the base notification first, then a second one for the derived name. The nested call
    ''' passes "JmenoAPrijmeni", which matches no case, so the recursion stops there.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "Jmeno", "Prijmeni"
                OnPropertyChanged("JmenoAPrijmeni")
        End Select
    End Sub

    ' Informace o maximální délce vlastností třídy
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Length limits of 50 for both names. The Friend constructor keeps creation inside the
    ''' assembly, and the single shared mDelky is returned to every client.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Jmeno() As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property Prijmeni() As Integer
            Get
                Return 50
            End Get
        End Property
    End Class

    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM LOCKlienti WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCKlienti"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible


            .ConnectionName = "Local"
            .TableName = "LOCKlienti"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCKlienti"
            ' Runs last, so SmallStatic and the full initial read replace the values set above.
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property Jmeno As String
        Get
            Return CStr(Me("Jmeno"))
        End Get
        Set(ByVal value As String)
            ' Cuts input to the 50 characters given by MaximalniDelka.Jmeno, so a 60-character
            ' name keeps its first 50. Nothing is passed through untouched, since Left is skipped
            ' for it.
            If value IsNot Nothing Then value = Left(value, 50)
            Me("Jmeno") = value
        End Set
    End Property
    Public ReadOnly Property Prijmeni As String
        Get
            Return CStr(Me("Prijmeni"))
        End Get
    End Property
    ''' <summary>
    ''' Balance held as Decimal; the setter stores the value as given, with no rounding or range
    ''' check.
    ''' </summary>
    Public Property Konto As Decimal
        Get
            Return CDec(Me("Konto"))
        End Get
        Set(ByVal value As Decimal)

            Me("Konto") = value
        End Set
    End Property


End Class
