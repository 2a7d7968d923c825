''' <summary>
''' Supplies values for templates: the logged-in user and the terminal from the clsJadroISKAM core,
''' and the current time formatted in a chosen culture. Instances come only from the shared
''' DejVlastnostiSablony factories, because both constructors are private. The parameterless
''' constructor uses common.Roos.Culture, and the other uses TemplateCulture unless it is null or
''' whitespace. The date properties read Now on each call, so two reads can differ.
''' </summary>
Public Class clsVlastnostiProSablony
    Public Shared Function DejVlastnostiSablony() As clsVlastnostiProSablony
        Return New clsVlastnostiProSablony
    End Function
    Public Shared Function DejVlastnostiSablony(ByVal TemplateCulture As String) As clsVlastnostiProSablony
        Return New clsVlastnostiProSablony(TemplateCulture)
    End Function

    Dim Culture As Globalization.CultureInfo

    Private Sub New()
        Culture = New Globalization.CultureInfo(common.Roos.Culture)
    End Sub

    Private Sub New(ByVal TemplateCulture As String)
        Culture = New Globalization.CultureInfo(common.Roos.Culture)
        ' A blank TemplateCulture falls back to common.Roos.Culture. A name CultureInfo does not
        ' recognise makes the constructor throw.
        If String.IsNullOrWhiteSpace(TemplateCulture) Then
            Culture = New Globalization.CultureInfo(common.Roos.Culture)
        Else
            Culture = New Globalization.CultureInfo(TemplateCulture)
        End If
    End Sub

    Private Shared ReadOnly Property Jadro() As clsJadroISKAM
        Get
            Return clsJadroISKAM.GetJadro
        End Get
    End Property

    Public ReadOnly Property PrihlasenyUzivatel() As clsUzivatel
        Get
            Return Jadro.PrihlasenyUzivatel
        End Get
    End Property

    Public ReadOnly Property Terminal() As clsTerminal
        Get
            Return Jadro.Terminal
        End Get
    End Property

    Public ReadOnly Property DatumDlouhe() As String
        Get
            Return Now.ToString("D", Culture)
        End Get
    End Property

    Public ReadOnly Property Datum() As String
        Get
            Return Now.ToString("d", Culture)
        End Get
    End Property

    Public ReadOnly Property DatumSCasem() As String
        Get
            Return Now.ToString("G", Culture)
        End Get
    End Property
    Public ReadOnly Property HorizontalniCara() As String
        Get
            Return ""
        End Get
    End Property


End Class
