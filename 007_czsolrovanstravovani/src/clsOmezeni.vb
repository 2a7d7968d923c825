' Represents one row of the Omezeni table in the Stravovani database and loads the whole table at
' once. String properties are cut to the same lengths that DelkyRetezcu publishes, and Validace
' reports a missing Zkratka, Nazev or interval before deferring to the base class. The interval is
' stored as a single character and converted to and from the Intervaly enum. IntervalyPopis gives
' that interval's description from colIntervaly, and TranslateColumnNameToProperty ties the
' interval column to both properties.
Option Explicit On 'zde nutno předepsat!!

Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan.common.Roos
Imports cz.solrovan.sys
Public Class clsOmezeni
	Inherits DataRowBasedObject


	''' <summary>
	''' Restrictions are loaded whole with SmallStatic, and the query has no filter. Rows with Zruseno
	''' set are included.
	''' </summary>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
		LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Omezeni WHERE 1=1"

	End Sub


    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' New rows show resource text 3329 from Roos.GRS, and saved rows show Nazev.
            If Me.IsNew Then Return Roos.GRS(3329)
            Return Me.Nazev
        End Get
    End Property

    ''' <summary>
    ''' Returns a message text when the named property fails its rule. A property that passes, or
    ''' any other name, falls through to the base class result. Zkratka and Nazev fail on Nothing or
    ''' an empty string, and IDkIntervaly fails on Intervaly.undefined.
    ''' </summary>
    Protected Overrides Function Validace(ByVal PropertyName As String) As String
        Select Case PropertyName
            Case "Zkratka"
                If Me.Zkratka Is Nothing OrElse Me.Zkratka = "" Then
                    Return Roos.GRS(4161)
                End If
            Case "Nazev"
                If Me.Nazev Is Nothing OrElse Me.Nazev = "" Then
                    Return Roos.GRS(4160)
                End If
            Case "IDkIntervaly"
                If Me.IDkIntervaly = Intervaly.undefined Then
                    Return Roos.GRS(4212)
                End If
        End Select
        Return MyBase.Validace(PropertyName)
    End Function
    ''' <summary>
    ''' These limits must match the Left() truncations in the Nazev, Poznamka and Zkratka setters,
    ''' since the numbers are written in both places. IDkIntervaly is 1 because the enum is stored
    ''' as one character. The Friend constructor keeps instances inside this assembly, and every
    ''' MaximalniDelka call returns the single shared mDelky.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka As Integer
            Get
                Return 6
            End Get
        End Property
        Public ReadOnly Property Nazev As Integer
            Get
                Return 64
            End Get
        End Property
        Public ReadOnly Property IDkIntervaly As Integer
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property Poznamka As Integer
            Get
                Return 256
            End Get
        End Property
    End Class

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' UpravLoadParams at the end switches the load type to SmallStatic and the initial load to all
    ''' rows.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

        ' The key ID, connection, table name and collection name set here are kept as they are.
        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM Omezeni WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Omezeni"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"
        GetLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

        GetLoadParams.ConnectionName = "Stravovani"
        GetLoadParams.TableName = "Omezeni"

        GetLoadParams.HasValue = True

        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True

        GetLoadParams.CollectionName = "colOmezeni"

        UpravLoadParams(GetLoadParams)
    End Function

    ''' <summary>
    ''' Konstruktor by neměl nikdy být použitý! Existuje jen kvůli apařbibárně závazným postupům pro implementaci kolekcí.
    ''' </summary>
    ''' <remarks>Tento konstruktor nepoužívej. Application Jadro vždy používá metodu GetItem z kolekce objektů.</remarks>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
        'do not use this constructor. Application Jadro always uses methods like collection.GetItem
    End Sub

    Public ReadOnly Property ID As Short
        Get
            Return CType(Me("ID"), Short)
        End Get
    End Property

    Public ReadOnly Property kIntervaly As ReadOnlyCollection(Of clsPopisEnumu(Of Intervaly))
        Get
            Return colIntervaly.DejKolekci
        End Get
    End Property

    Public ReadOnly Property IntervalyPopis As String
        Get
            Dim KsEditaci As clsPopisEnumu(Of Intervaly)
            ' SingleOrDefault returns Nothing when no description has this ID, which gives the
            ' empty string below. It throws InvalidOperationException if colIntervaly holds more
            ' than one entry with the same ID.
            KsEditaci = kIntervaly.SingleOrDefault(Function(f As clsPopisEnumu(Of Intervaly)) (f.ID = Me.IDkIntervaly))
            If KsEditaci IsNot Nothing Then
                Return KsEditaci.Popis
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property IDkIntervaly As Intervaly
        Get
            ' The column holds one character whose code is the enum value. Asc turns it back into
            ' the number, so a stored Chr(3) reads as the Intervaly member with value 3.
            Return CType(Asc(Me("IDkIntervaly")), Intervaly)
        End Get
        Set(value As Intervaly)
            ' CType to Byte throws OverflowException for enum values outside 0 to 255, so each
            ' Intervaly member that is written must fit in one character code. Unlike the other
            ' setters, this one writes without calling MenimHodnotuPropertky.
            Me("IDkIntervaly") = Chr(CType(value, Byte))
        End Set
    End Property

    <PopisParametru(1430)> _
    Public Property UzivatelZrusil As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return colUzivatele.GetItem(CType(Me("IDUzivateleZrusil"), Short))
            End If
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property NasobekPracDnu As Short
        Get
            Return CType(Me("NasobekPracDnu"), Short)
        End Get
        Set(value As Short)
            If Me.MenimHodnotuPropertky("NasobekPracDnu", value) Then Me("NasobekPracDnu") = value
        End Set
    End Property

    Public Property Nazev As String
        Get
            Return CType(Me("Nazev"), String)
        End Get
        Set(value As String)
            ' The change check sees the untruncated value, and only the stored value is cut. A
            ' 70-character name is saved as its first 64 characters.
            If Me.MenimHodnotuPropertky("Nazev", value) Then
                If value IsNot Nothing Then value = Left(value, 64)
                Me("Nazev") = value
            End If
        End Set
    End Property

    Public Property PocetOdberu As Short
        Get
            Return CType(Me("PocetOdberu"), Short)
        End Get
        Set(value As Short)
            If Me.MenimHodnotuPropertky("PocetOdberu", value) Then Me("PocetOdberu") = value
        End Set
    End Property

    Public Property Poznamka As String
        Get
            Return CType(Me("Poznamka"), String)
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Poznamka", value) Then
                ' Same rule as Nazev, with a limit of 256.
                If value IsNot Nothing Then value = Left(value, 256)
                Me("Poznamka") = value
            End If
        End Set
    End Property

    Public Property Zkratka As String
        Get
            Return CType(Me("Zkratka"), String)
        End Get
        Set(value As String)
            If Me.MenimHodnotuPropertky("Zkratka", value) Then
                ' Cut to 6 characters, matching DelkyRetezcu.Zkratka.
                If value IsNot Nothing Then value = Left(value, 6)
                Me("Zkratka") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CType(Me("Zmeneno"), Date)
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return colUzivatele.GetItem(CType(Me("Zmenil"), Short))
        End Get
    End Property

    Public Property Zruseno As Date?
        Get
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(value As Date?)
            If Me.MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
        End Set
   End Property


    ''' <summary>
    ''' IDkIntervaly returns two names because IntervalyPopis is derived from the same column.
    ''' IDUzivateleZrusil maps to UzivatelZrusil, and any other column maps to itself.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()

        Select Case ColumnName

            Case "IDkIntervaly"
                Dim PriorityProperty(1) As String
                PriorityProperty(0) = "IDkIntervaly"
                PriorityProperty(1) = "IntervalyPopis"
                Return PriorityProperty

            Case "IDUzivateleZrusil"
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = "UzivatelZrusil"
                Return PriorityProperty

            Case Else
                Dim PriorityProperty(0) As String
                PriorityProperty(0) = ColumnName
                Return PriorityProperty

        End Select

    End Function

End Class
