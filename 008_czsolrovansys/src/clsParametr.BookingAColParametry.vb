Partial Public Class clsParametr
    Inherits cz.solrovan.common.DataRowBasedObject
    Partial Public Class ModulBooking
        Inherits cz.solrovan.common.clsViewModelBase
        ''' <summary>
        ''' Static keeps one ParamObj for each ModulBooking instance. It is created on the first
        ''' read, and every later read returns that same object. The same holds for every property
        ''' in this class.
        ''' </summary>
        Public ReadOnly Property TypOsobyProRezervace As ParamObj(Of Short)
            Get
                Static Params As New ParamObj(Of Short)(208, 918, 918, 0)
                Return Params
            End Get
        End Property
        Public ReadOnly Property FirmaProObjednavky As ParamObj(Of clsFirma)
            Get
                ' The last argument has the parameter's own type. For a clsFirma parameter that
                ' value is Nothing, and for the numeric and Boolean ones it is 0, 0D or False.
                Static Params As New ParamObj(Of clsFirma)(211, 5414, 5414, Nothing)
                Return Params
            End Get
        End Property
        Public ReadOnly Property BarvaObjednavky As ParamObj(Of Integer)
            Get
                Static Params As New ParamObj(Of Integer)(212, 5415, 5415, 0)
                Return Params
            End Get
        End Property
        Public ReadOnly Property PrepocistCenu As ParamObj(Of Boolean)
            Get
                Static Params As New ParamObj(Of Boolean)(216, 5435, 5435, False)
                Return Params
            End Get
        End Property
        Public ReadOnly Property PouzitKurzZeSmenarny As ParamObj(Of Boolean)
            Get
                Static Params As New ParamObj(Of Boolean)(217, 5436, 5436, False)
                Return Params
            End Get
        End Property
        Public ReadOnly Property PrevodnyKurz As ParamObj(Of Decimal)
            Get
                Static Params As New ParamObj(Of Decimal)(218, 5437, 5437, 0D)
                Return Params
            End Get
        End Property
    End Class
End Class
''' <summary>
''' Kolekce obsahuje paramentry systému.
''' </summary>
Public Class colParametry
    Inherits common.TableBasedCollection(Of clsParametr, Short)
    ''' <summary>
    ''' Singleton.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly mMyCollection As Object
    ''' <summary>
    ''' Singleton.
    ''' </summary>
    ''' <remarks></remarks>
    Shared Sub New()
        ' This flag is set before SharedDataTable is read on the next line, so the load that
        ' builds the singleton already sees it.
        LzeNacistZLokalni = True
        ' A shared constructor runs once per AppDomain, so this is the only instance DejParametry
        ' ever hands out.
        mMyCollection = New colParametry(SharedDataTable)
    End Sub
    ''' <summary>
    ''' Interní konstruktor.
    ''' </summary>
    ''' <param name="Where">Klauzule WHERE.</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub
#Region "Singleton a navazující služby"
    ''' <summary>
    ''' Vrací sdílenou (perzistentní) kolekci parametrů. Ta se načte při startu a ukládá až v následujícím sezení.<br/>
    ''' Tzn. když je potřeba parametr uložit, tak se uloží do databáze i current data v této kolekci, ale budou se brát už až v dalším sezení aplikace.
    ''' </summary>
    ''' <value>xx</value>
    ''' <returns>xx</returns>
    ''' <remarks>Smí existovat vždy jen jedna instance této kolekce pro jednu databázi v aktuální session aplikace.</remarks>
    Public Shared ReadOnly Property MySharedDataTable As DataTable
        Get
            Return SharedDataTable
        End Get
    End Property
    ''' <summary>
    ''' Nově se nemají používat metody DejParametry() jedné každé instance kolekce, ale jedna sdílená kolekce.<br/>
    ''' Ta je vždy synchronizována s databází, kdežto jednotlivé instance nemusí.<br/>
    ''' Důvodem je, že po změnu je nutné restartovat JEN aplikace, NE sql server.<br/>
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Úmyslně má metoda stejný název jako dřívejší metoda instanční, aby si člověk uvědomil, že se vzal jiný postup.<br/>
    ''' Ještě je tu implementována vlastnost MySharedDataTable pro zpětnou kompatibilitu s kodem.</remarks>
    Public Shared Function DejParametry() As colParametry
        ' The field is typed As Object, so this relies on an implicit narrowing conversion to
        ' colParametry.
        Return mMyCollection
    End Function
    ''' <summary>
    ''' Načte parametr pro zobrazování smluv, jenž se nastavuje nějak ze stránek Terminálu.
    ''' Pro zkoušku je tu zdejší collection, ale pokud by to fungovalo s warningama, tak by se to mohlo rozšířit na všechny parametry.
    ''' Metoda je tu pak už i bez singletona.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function NactiParametrZobrazovaniSmluvWeb() As colParametry
        ' Unlike DejParametry, this builds a new collection on every call, filtered to a single
        ' row. It therefore reads the database at call time rather than the copy loaded at start.
        Return New colParametry("ID=120")
    End Function
#End Region
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
