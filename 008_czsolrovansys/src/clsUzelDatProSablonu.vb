''' <summary>
''' Builds a serializable tree of named text values, where each node holds a name, a value and a
''' list of child nodes of the same type. The one-argument constructor gives a node whose value is
''' an empty string, meant to act as a parent. Potomci creates its list on first read, so callers
''' can add children straight away.
''' </summary>
<Serializable()>
Public Class clsUzelDatProSablonu

    Private mNazevParametru As String
    Private mHodnotaParametru As String
    Private mPotomci As List(Of clsUzelDatProSablonu)

    Public Property HodnotaParametru() As String
        Get
            Return mHodnotaParametru
        End Get
        Set(ByVal value As String)
            mHodnotaParametru = value
        End Set
    End Property

    Public Property NazevParametru() As String
        Get
            Return mNazevParametru
        End Get
        Set(ByVal value As String)
            mNazevParametru = value
        End Set
    End Property

    Public Property Potomci() As List(Of clsUzelDatProSablonu)
        Get
            ' A read always returns a usable list. Assigning Nothing makes the next read start a
            ' fresh empty list.
            If mPotomci Is Nothing Then mPotomci = New List(Of clsUzelDatProSablonu)
            Return mPotomci
        End Get
        Set(ByVal value As List(Of clsUzelDatProSablonu))
            mPotomci = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>Uzel bez vlastní hodnoty (rodič kolekce nebo položka), jen s potomky.</summary>
    Public Sub New(ByVal NazevParametru As String)
        Me.New(NazevParametru, "")
    End Sub

    Public Sub New(ByVal NazevParametru As String, ByVal HodnotaParametru As String)

        mNazevParametru = NazevParametru
        mHodnotaParametru = HodnotaParametru
    End Sub

End Class
