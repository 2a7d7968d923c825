Imports cz.solrovan.common
''' <summary>
''' A fixed set of sex values, each a one-character code with a display name. The constructor is
''' private, so only the instances built here exist.
''' </summary>
Public Class clsPohlavi
    Private Shared mPohlavi As ObjectModel.ReadOnlyCollection(Of clsPohlavi)
    Private Shared mPohlaviSNerozhoduje As ObjectModel.ReadOnlyCollection(Of clsPohlavi)

    Private ReadOnly mZkratka As Char
    Private ReadOnly mNazev As String
    Public ReadOnly Property Zkratka() As Char
        Get
            Return mZkratka
        End Get
    End Property
    Public ReadOnly Property Nazev() As String
        Get
            Return mNazev
        End Get
    End Property
    Private Sub New(ByVal Nazev As String, ByVal Zkratka As Char)
        mNazev = Nazev
        mZkratka = Zkratka
    End Sub
    Public Shared ReadOnly Property Pohlavi() As ObjectModel.ReadOnlyCollection(Of clsPohlavi)
        Get
            ' Built on first access and then cached. The names come from Roos.GRS and the codes
            ' are "M" and "Z".
            If mPohlavi Is Nothing Then
                Dim pohl As New Generic.List(Of clsPohlavi)
                pohl.Add(New clsPohlavi(Roos.GRS(672), "M"c))
                pohl.Add(New clsPohlavi(Roos.GRS(673), "Z"c))
                mPohlavi = pohl.AsReadOnly
            End If
            Return mPohlavi
        End Get
    End Property

    Public Shared ReadOnly Property PohlaviSNerozhoduje() As ObjectModel.ReadOnlyCollection(Of clsPohlavi)
        Get
            If mPohlaviSNerozhoduje Is Nothing Then
                Dim pohlSNerozhoduje As New Generic.List(Of clsPohlavi)
                ' Reuses the same two objects from Pohlavi, so both lists share them, then adds a
                ' third entry with code "0".
                pohlSNerozhoduje.AddRange(Pohlavi)
                pohlSNerozhoduje.Add(New clsPohlavi(Roos.GRS(3623), "0"c))
                mPohlaviSNerozhoduje = pohlSNerozhoduje.AsReadOnly
            End If
            Return mPohlaviSNerozhoduje
        End Get
    End Property
    Public Shared Function DejPohlavi(ByVal Pohlavi As String) As clsPohlavi
        ' Only the exact strings "M" and "Z" are accepted. Any other string, including "0" from
        ' PohlaviSNerozhoduje, or Nothing, throws ArgumentException.
        Select Case Pohlavi
            Case "M"
                ' Returns the cached instance, so repeated calls give the same object found in
                ' Pohlavi.
                Return clsPohlavi.Pohlavi.First(Function(p) p.Zkratka = "M")
            Case "Z"
                Return clsPohlavi.Pohlavi.First(Function(p) p.Zkratka = "Z")
            Case Else
                Throw New ArgumentException("Pohlaví: """ + Pohlavi + """ neexistuje")
        End Select
    End Function
    Public Overrides Function ToString() As String
        ' Anything that shows the object through ToString displays its Nazev.
        Return Nazev
    End Function

End Class
