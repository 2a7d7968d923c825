' Wraps a row of the Ucty table, where the IBAN column is the only stored form of the account.
' clsIBAN reads the bank code, prefix and account number out of it, and setting any one of them
' rebuilds the whole IBAN from the new part and the other two current parts. The PropertyChanged
' handler re-raises change notices for derived properties whenever IBAN changes. New items start
' with a zero-filled IBAN, and Validace runs a modulo 11 check on the prefix and number.
Imports cz.solrovan.common

Public Class clsUcet
    Inherits DataRowBasedObject

#Region "Různé vlastnosti"

    Public Property KodBanky As String
        Get
            Return clsIBAN.KodBankyZIBANu(IBAN)
        End Get
        Set(value As String)
            ' The prefix and number are read from the current IBAN before it is replaced, so only
            ' the bank code changes.
            IBAN = clsIBAN.DejIBAN(value, PredcisliUctu, CisloUctu)
        End Set
    End Property

    Public ReadOnly Property KodStatu As String
        Get
            ' Only an IBAN of exactly 24 characters yields a country code; a shorter, longer or
            ' missing one gives an empty result.
            If Not String.IsNullOrEmpty(IBAN) AndAlso IBAN.Length = 24 Then
                Return Left(IBAN, 2)
            End If
            Return ""
        End Get
    End Property

    Public Property PredcisliUctu As String
        Get
            Return clsIBAN.PredcisliUctuZIBANu(IBAN)
        End Get
        Set(value As String)
            IBAN = clsIBAN.DejIBAN(KodBanky, value, CisloUctu)
        End Set
    End Property

    Public Property CisloUctu As String
        Get
            Return clsIBAN.CisloUctuZIBANu(IBAN)
        End Get
        Set(value As String)
            IBAN = clsIBAN.DejIBAN(KodBanky, PredcisliUctu, value)
        End Set
    End Property

    Public ReadOnly Property CisloUctuSPredcislim As String
        Get
            Return PredcisliUctu & "-" & CisloUctu
        End Get
    End Property

    Public ReadOnly Property CisloUctuSPredcislimAKodem As String
        Get
            ' For example, prefix "000019", number "0123456789" and bank code "0800" give
            ' "000019-0123456789/0800".
            Return PredcisliUctu & "-" & CisloUctu & "/" & KodBanky
        End Get
    End Property

    Public ReadOnly Property CisloUctuSPredcislim2 As String
        Get
            Return PredcisliUctu & CisloUctu
        End Get
    End Property

    Public ReadOnly Property CisloUctuMultiCASH As String
        Get
            ' Leading zeros are dropped from the prefix only: "000019" and "0123456789" give "19
            ' 0123456789", and an all-zero prefix leaves a leading space.
            Return PredcisliUctu.TrimStart("0"c) & " " & CisloUctu
        End Get
    End Property

    Protected Overrides Function Validace(PropertyName As String) As String
        Select Case PropertyName
            Case "CisloUctu", "PredcisliUctu"
                ' Both parts are checked together, so editing either one re-validates the pair; a
                ' pass yields an empty message and a failure yields the text from GRS(3658).
                Return CStr(IIf(CBool(clsIBAN.KontrolaNaModulo11(PredcisliUctu, CisloUctu)), "", GRS(3658))) '"Kontrola vstupu: Číslo účtu není ve správném formátu."
        End Select
        ' Properties other than the two account parts report no error here, and the base
        ' validation is not consulted.
        Return ""
    End Function

    Private Sub clsUcet_PropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
        Select Case e.PropertyName
            Case "IBAN"
                ' The listed derived properties have no storage of their own, so their notices
                ' have to come from the IBAN change.
                OnPropertyChanged("CisloUctu")
                OnPropertyChanged("PredcisliUctu")
                OnPropertyChanged("KodBanky")
                OnPropertyChanged("KodStatu")
                OnPropertyChanged("CisloUctuSPredcislim")
                OnPropertyChanged("CisloUctuSPredcislim2")
        End Select
    End Sub

#End Region

#Region "OverridesKLS"
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' This replaces the load type set in GetLoadParams, and the shared collection loads
        ' every account.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Ucty WHERE 1=1"

    End Sub

    Protected Overrides Sub OnNewItem()
        MyBase.OnNewItem()
        ' Runs after the base initialisation so that the new row has an IBAN from which the part
        ' getters can read.
        IBAN = clsIBAN.DejIBAN("0000", "000000", "0000000000")
    End Sub


#End Region

#Region "Do kódu definující vlastnosti objektů"
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    '*** Popis parametrů pro objekty načítané do kolekce
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams

        ' Teď mám povinnost zadat alespoň tyhle pole

        LoadParams.LoadCommandForAllMembers = _
            "SELECT * FROM Ucty WHERE 1=1"

        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Ucty"

        LoadParams.PrimaryKeyNameForQuery = "ID"

        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic


        LoadParams.ConnectionName = "System"

        LoadParams.TableName = "Ucty"

        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True

        LoadParams.CollectionName = "colUcty"

        'Přizpůsobení konkrétnímu objektu (není-li to jinak, tak tedy možnost tuto metodu přepsat)
        UpravLoadParams(LoadParams)

        Return LoadParams
    End Function

    '*** Konstruktor
    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()

    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' The Friend constructor limits creation to this assembly, and the single IBAN length matches
    ''' the cut in the IBAN setter.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        ReadOnly Property IBAN As Integer
            Get
                Return 24
            End Get
        End Property
    End Class

    '*** Vlastnosti
    Public Property IBAN As String
        Get
            Return CStr(Me("IBAN"))
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("IBAN", value) Then Exit Property
            ' After the MenimHodnotuPropertky check, a longer value keeps its first 24 characters,
            ' which is the length KodStatu requires.
            If Not value Is Nothing Then value = Left(value, 24)
            Me("IBAN") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

#End Region
End Class
