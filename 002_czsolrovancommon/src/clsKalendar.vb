Imports System.Collections.ObjectModel

''' <summary>
''' Umožňuje zjišťovat nepracovní dny apod.
''' </summary>
''' <remarks></remarks>
Public Class clsKalendar
    ''' <summary>
    ''' Stát, pro nějž se zjišťují nepracovní dny
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum Staty
        ''' <summary>
        ''' ČR
        ''' </summary>
        ''' <remarks></remarks>
        Cesko = 0
        ''' <summary>
        ''' SR
        ''' </summary>
        ''' <remarks></remarks>
        Slovensko = 1
    End Enum

    ''' <summary>
    ''' Shared state, so changing Stat affects every caller in the process.
    ''' </summary>
    Private Shared mStat As Staty = Staty.Cesko

    Public Shared Property Stat As Staty
        Get
            Return mStat
        End Get
        Set(value As Staty)
            mStat = value
        End Set
    End Property

    Private Shared ReadOnly Property ceskeNepracovniDny As ReadOnlyCollection(Of Date)
        Get
            ' Only day and month are compared, so the years here carry no meaning. A day and month
            ' listed twice would fail the Count = 1 test and read as a working day.
            Static ceskeNepracovniDnyData As New List(Of Date) From {
                #1/1/2000#, 'nový rok
                #5/1/2000#, 'svátek práce
                #5/8/2000#, 'svátek vítězství
                #7/5/2000#, 'Cyril a Metoděj
                #7/6/2000#, 'Jan Hus
                #9/28/2010#, 'den české státnosti
                #10/28/2010#, 'den vzniku ČSR
                #11/17/2000#, 'den boje za svobodu a demokracii
                #12/24/2000#, 'štědrý den
                #12/25/2000#, '1. svátek vánoční
                #12/26/2000# '2. svátek vánoční
            }

            Return ceskeNepracovniDnyData.AsReadOnly
        End Get
    End Property

    Private Shared ReadOnly Property slovenskeNepracovniDny As ReadOnlyCollection(Of Date)
        Get
            Static slovenskeNepracovniDnyData As New List(Of Date) From {
                #1/1/2000#, 'nový rok
                #1/6/2000#, 'zjevení Páně
                #5/1/2000#, 'svátek práce
                #5/8/2000#, 'svátek vítězství
                #7/5/2000#, 'Cyril a Metoděj
                #8/29/2000#, 'státní svátek
                #9/1/2000#, 'ústava
                #9/15/2010#, 'Sedmibolestná Panna Marie
                #11/1/2010#, 'Všech svatých
                #11/17/2000#, 'den boje za svobodu a demokracii
                #12/24/2000#, 'štědrý den
                #12/25/2000#, '1. svátek vánoční
                #12/26/2000# '2. svátek vánoční
            }

            Return slovenskeNepracovniDnyData.AsReadOnly
        End Get
    End Property

    Public Shared ReadOnly Property NepracovniDny As ReadOnlyCollection(Of Date)
        Get
            Select Case Stat
                Case Staty.Cesko
                    Return ceskeNepracovniDny
                Case Staty.Slovensko
                    Return slovenskeNepracovniDny
                ' Any other value falls back to the Czech list.
                Case Else
                    Return ceskeNepracovniDny
            End Select
        End Get
    End Property

    Public Shared Function VelikonocniPondeli(ByVal rok As Integer) As Date
        Dim k As Object = rok Mod 19, l As Object = rok Mod 4, m As Object = rok Mod 7 'zbytky po dělení
        Dim d, cd
        ' The constants 24 and 5 hold for the years 1900 to 2099.
        Dim konstM As Object = 24, konstN As Object = 5 'konstanty algoritmu
        d = (19 * k + konstM) Mod 30
        cd = (konstN + 2 * l + 4 * m + 6 * d) Mod 7
        'uvedené řádky jsou přímým překladem pascalovského algoritmu

        Dim t As Object = d + cd - 9 'den velikonoční neděle v dubnu
        Dim cdpm As Object 'měsíc velikonoční neděle

        'Podle dokumentu byla na Nicejském koncilu v r. 325 ustanovena neděle po prvním jarním úplňku jako datum velikonoc.
        If t = 25 And d = 28 And cd = 6 And k > 10 Then
            t = 18 : cdpm = 4
        ElseIf t >= 1 And t <= 25 Then
            cdpm = 4
        Else
            ' Only t = 26 reaches here, which moves Easter Sunday to 19 April.
            If t > 25 Then
                t = t - 7
                cdpm = 4
            Else
                t = 22 + d + cd : cdpm = 3
            End If
        End If

        VelikonocniPondeli = DateSerial(rok, cdpm, t).AddDays(1)
    End Function

    Public Shared Function VelkyPatek(ByVal rok As Integer) As Date
        VelkyPatek = VelikonocniPondeli(rok).AddDays(-3)
    End Function

    Private Shared Function jeVelikonocniPondeli(ByVal Den As Date) As Boolean
        Dim VPo As Date = VelikonocniPondeli(Den.Year)
        Return VPo.Month = Den.Month AndAlso VPo.Day = Den.Day
    End Function

    Private Shared Function jeVelkyPatek(ByVal Den As Date) As Boolean
        Dim VP As Date = VelkyPatek(Den.Year)
        Return VP.Month = Den.Month AndAlso VP.Day = Den.Day
    End Function

    ''' <summary>
    ''' Vrací true pokud daný den je pracovní, false pokud je to sobota, neděle, nebo svátek.
    ''' </summary>
    ''' <param name="Datum"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PracovniDen(ByVal Datum As Date) As Boolean
        If Datum.DayOfWeek = DayOfWeek.Saturday OrElse Datum.DayOfWeek = DayOfWeek.Sunday Then Return False
        ' Easter Monday is a holiday in both states, and Good Friday only in Slovakia.
        If NepracovniDny.Where(Function(f) f.Day = Datum.Day AndAlso f.Month = Datum.Month).Count = 1 Then Return False

        'Pro výpočet pracovních dnů bereme v potaz jen tyto:
        If (Stat = Staty.Cesko OrElse Stat = Staty.Slovensko) AndAlso jeVelikonocniPondeli(Datum) Then Return False 'Velikonoční pondělí
        If Stat = Staty.Slovensko AndAlso jeVelkyPatek(Datum) Then Return False 'Velký pátek

        Return True
    End Function

    ''' <summary>
    ''' Uvažuje pouze státní svátky, ne běžné dny zákonného volna
    ''' </summary>
    ''' <param name="Datum"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function JeSvatek(ByVal Datum As Date) As Boolean
        ' Weekends are not excluded, so a holiday falling on Saturday or Sunday still returns
        ' True.
        Return (NepracovniDny.Where(Function(f) f.Day = Datum.Day AndAlso f.Month = Datum.Month).Count = 1 OrElse _
            jeVelikonocniPondeli(Datum) OrElse (mStat = Staty.Slovensko And jeVelkyPatek(Datum)))
    End Function

    Public Shared Function DejPocetPracovnichDnuVMesici(ByVal Datum As Date) As Integer
        'Vrací počet pracovních dnů v měsíci, ve kterém se datum nachází
        Dim PocetPracDnu As Integer = 0, PocetDniVMesici As Integer = Date.DaysInMonth(Datum.Year, Datum.Month)
        Dim PomDatum As Date = New Date(Datum.Year, Datum.Month, 1)

        For i As Integer = 1 To PocetDniVMesici
            ' This repeats the rules in PracovniDen so that the count matches it day by day.
            If PomDatum.DayOfWeek <> DayOfWeek.Saturday AndAlso PomDatum.DayOfWeek <> DayOfWeek.Sunday Then
                If Not JeSvatek(PomDatum) Then 'Pokud není svátek. Zákonné volno ale pracovním dnem je.
                    PocetPracDnu += 1
                End If
            End If
            PomDatum = PomDatum.AddDays(1)
        Next

        Return PocetPracDnu
    End Function
End Class
