' Provides one shared object through which other code subscribes to events and through which the
' hotel code raises them. Each event carries an argument object that handlers may read or change.
' Callers get the object with GetSignaler and attach handlers to it. RaiseEvent runs the handlers
' synchronously, so the code that raised an event sees any changes as soon as the raise returns.
' For HromadneVraceniKauce, the changed condition string is copied back to the caller.
Imports System.Text
Imports cz.solrovan.sys

Public Class clsHotelSignaler
    ''' <summary>
    ''' Created once when the type initializes; with the private constructor below, this is the only
    ''' instance there can be.
    ''' </summary>
    Private Shared mJedinacek As New clsHotelSignaler

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the same instance on every call, so handlers attached through one caller are raised
    ''' for every other caller.
    ''' </summary>
    Public Shared Function GetSignaler() As clsHotelSignaler
        Return mJedinacek
    End Function

    Public Class UpravDotazVyuctovaniUbytovaniEventArgs
        Inherits EventArgs

        Private mNazvy As DBBase.NazvyTabulek

        ''' <summary>
        ''' Friend, so only this assembly can create these arguments; the table names are fixed when
        ''' the object is built.
        ''' </summary>
        Friend Sub New(ByVal Nazvy As DBBase.NazvyTabulek)
            mNazvy = Nazvy
        End Sub

        ''' <summary>
        ''' Handlers may append to this builder or replace it, and the raiser reads it back after
        ''' the event returns.
        ''' </summary>
        Public Property SQL As StringBuilder
        Public ReadOnly Property NazvyTabulek As DBBase.NazvyTabulek
            Get
                Return mNazvy
            End Get
        End Property
    End Class

    Public Event UpravDotazVyuctovani(ByVal sender As Object, ByVal e As UpravDotazVyuctovaniUbytovaniEventArgs)

    ''' <summary>
    ''' Friend, unlike the other raisers, so only code in this assembly can raise this event.
    ''' </summary>
    Friend Sub OnUpravDotazVyuctovani(sender As Object, e As UpravDotazVyuctovaniUbytovaniEventArgs)
        RaiseEvent UpravDotazVyuctovani(sender, e)
    End Sub

    Public Delegate Sub PredZobrazenimDialoguKauceEventHandler(ByVal sender As Object, ByVal e As VyberKauceEventArgs)
    Public Class VyberKauceEventArgs
        Inherits EventArgs

        Public Property VybratHotovost As Decimal
        Public Property AktualniStavKauce As Decimal
        Public Property NovyStavKauce As Decimal
        Public Property Kauce2 As Decimal
        Public Property PouzitKauci2 As Boolean
        ''' <summary>
        ''' ZaplatiPrevodem and Inkasovat start False and ZobrazitDialog starts True, so with no
        ''' handlers attached the raiser sees these values.
        ''' </summary>
        Public Property ZaplatiPrevodem As Boolean = False
        Public Property Inkasovat As Boolean = False
        Public Property ZobrazitDialog As Boolean = True
    End Class

    Public Event PredZobrazenimDialoguKauce As PredZobrazenimDialoguKauceEventHandler

    Public Sub OnPredZobrazenimDialoguKauce(ByVal sender As Object, ByVal e As VyberKauceEventArgs)
        RaiseEvent PredZobrazenimDialoguKauce(sender, e)
    End Sub

    Public Delegate Sub HromadneVraceniKauceEventHandler(ByVal sender As Object, ByVal e As PodminkaProVraceniKauceEventArgs)
    Public Class PodminkaProVraceniKauceEventArgs
        Public Property Podminka As String
    End Class
    Public Event HromadneVraceniKauce As HromadneVraceniKauceEventHandler

    ''' <summary>
    ''' If the string holds "A" and one handler sets Podminka to "A B", the caller's variable ends
    ''' as "A B". With no handlers it comes back unchanged. Several handlers each see the value left
    ''' by the one before.
    ''' </summary>
    Friend Sub ProvedKontroluHromadnehoVraceniKauce(ByRef DoplnujiciPodminka As String)
        Dim mArgs As New PodminkaProVraceniKauceEventArgs With {.Podminka = DoplnujiciPodminka}
        ' Sender is always Nothing here, so handlers must not rely on it.
        RaiseEvent HromadneVraceniKauce(Nothing, mArgs)
        DoplnujiciPodminka = mArgs.Podminka
    End Sub

    Public Delegate Sub UpravDataDopisuEventHandler(ByVal sender As Object, ByVal e As UpravDataDopisuEventArgs)
    Public Class UpravDataDopisuEventArgs
        Inherits EventArgs

        Public Property Data As clsDataProSablonu
        Public Property Ubytovani As clsUbytovani
    End Class
    Public Event UpravDataDopisu As UpravDataDopisuEventHandler

    Public Sub OnUpravDataDopisu(ByVal sender As Object, ByVal e As UpravDataDopisuEventArgs)
        RaiseEvent UpravDataDopisu(sender, e)
    End Sub
End Class
