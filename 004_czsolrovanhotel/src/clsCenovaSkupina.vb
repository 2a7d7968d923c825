''' <summary>
''' Represents one price group as a row of the CenoveSkupiny table on the Hotel connection, with
''' colCenoveSkupiny holding the shared, name-sorted set of all groups. GetLoadParams fills the load
''' defaults and then hands them to UpravLoadParams, whose settings win. A change to Luzek clears
''' the cached TypyLuzek list and raises a change for TypyLuzek, so the next read rebuilds the bed
''' choices. Saving appends a call to the PrepocetPoradnikyVolnaLuzka procedure with the logged-in
''' user's ID. The Nazev and Zkratka setters cut text to the lengths DelkyRetezcu reports.
''' </summary>
Public Class clsCenovaSkupina
    Inherits cz.solrovan.common.DataRowBasedObject

#Region " Členové - instanční "
    ''' <summary>
    ''' Cache behind TypyLuzek. Nothing means the list is rebuilt on the next read, and both the
    ''' constructor and a Luzek change set it back to Nothing.
    ''' </summary>
    Private mTypyLuzekSPopisem As List(Of TypyLuzekSPopisem)
#End Region

#Region " Konstruktor "
    ''' <summary>
    ''' The values set here are only defaults. UpravLoadParams runs last, so its settings
    ''' replace the SmallStatic load type and the TOP 0 initial query.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM CenoveSkupiny WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM CenoveSkupiny"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.ConnectionName = "Hotel"
        LoadParams.TableName = "CenoveSkupiny"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colCenoveSkupiny"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()

        mTypyLuzekSPopisem = Nothing
    End Sub
#End Region

#Region " Virtuální procedury "
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        ' SmallStaticNoUpdate loads every price group with LoadCommandForAllMembers (unsorted);
        ' the initial query below is not run.
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM CenoveSkupiny ORDER BY Nazev"
    End Sub

    Protected Overrides Sub OnNewItem()
        ' The base initialisation runs first. Luzek is then set to 0 through its setter, so a new
        ' group starts with no beds and TypyLuzek yields only the standard bed and the extra bed.
        MyBase.OnNewItem()

        'defaulty
        Me.Luzek = 0
    End Sub

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' Lists Nazev, Zkratka and Luzek as the values that may not be empty.
        Return New String() {"Nazev", "Zkratka", "Luzek"}
    End Function

    Protected Overrides Sub OnPropertyChanged(PropertyName As String)
        ' The cache is cleared before the TypyLuzek notification is raised, so a listener that
        ' reads TypyLuzek in response gets a freshly built list. The nested call with "TypyLuzek"
        ' matches no case, so it does not recurse further.
        MyBase.OnPropertyChanged(PropertyName)

        Select Case PropertyName
            Case "Luzek"
                'resetnout seznam typů lůžek, protože závisí na počtu dostupných lůžek
                mTypyLuzekSPopisem = Nothing
                Me.OnPropertyChanged("TypyLuzek")
        End Select
    End Sub
#End Region

#Region " Implementace potomků "
    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' A new, unsaved group shows the text Roos.GRS returns for a fixed number instead of
            ' its name.
            Return If(IsNew, cz.solrovan.common.Roos.GRS(3635), Nazev)
        End Get
    End Property

    Protected Overrides Sub AlterSaveQuery(SQL As System.Text.StringBuilder)
        ' Appends a call to dbo.PrepocetPoradnikyVolnaLuzka to the save SQL, with the logged-in
        ' user's ID passed through clsSQLDatabase.NotNull, so the procedure runs as part of saving
        ' a price group.
        SQL.AppendLine("EXECUTE dbo.PrepocetPoradnikyVolnaLuzka " & cz.solrovan.common.clsSQLDatabase.NotNull(cz.solrovan.sys.clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID))
    End Sub

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        ' Only the foreign-key column IDUzivateleZrusil is renamed, to the UzivatelZrusil property
        ' that exposes it. Every other column name comes back unchanged as a one-element array.
        Select Case ColumnName
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}

            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
#End Region

#Region " Lůžka "
    ''' <summary>   Vyrábí pro kombo nabídku typů lůžek v této cenové skupině. Na prvním místě je
    '''             standardní lůžko, pak ceny při neobsazených lůžkách (počet lůžek - 1) a nakonec přistýlka.
    '''          </summary>
    ''' <value>     Seznam možných lůžek </value>
    ReadOnly Property TypyLuzek As List(Of TypyLuzekSPopisem)
        Get
            ' The list is built once and reused until Luzek changes. For Luzek = 3 it holds
            ' Standardni (0), Neobsazene (1), Neobsazene (2) and Pristylka (0). For Luzek 0 or 1
            ' the loop does not run, and only the standard bed and the extra bed remain.
            If Me.mTypyLuzekSPopisem Is Nothing Then
                Me.mTypyLuzekSPopisem = New List(Of TypyLuzekSPopisem)
                Dim P As Integer?

                'normální lůžko
                Me.mTypyLuzekSPopisem.Add(New TypyLuzekSPopisem(hotel.TypyLuzek.Standardni, 0))

                For P = 1 To Me.Luzek - 1

                    Me.mTypyLuzekSPopisem.Add(New TypyLuzekSPopisem(hotel.TypyLuzek.Neobsazene, P))

                Next

                'přistýlka
                Me.mTypyLuzekSPopisem.Add(New TypyLuzekSPopisem(hotel.TypyLuzek.Pristylka, 0))

            End If

            Return Me.mTypyLuzekSPopisem
        End Get
    End Property

    ''' <summary>   Třída pro zjišťování významu lůžek a přístýlky. Abychom mohli dané hodnotě
    '''             přiřadit text, který má zobrazovat uživateli. </summary>
    Public Class TypyLuzekSPopisem
        'modelová třída
        Private ReadOnly mTypLuzka As TypyLuzek
        ''' <summary>
        ''' Stored as Int16 although the constructor takes an Integer, so the count is narrowed on
        ''' assignment.
        ''' </summary>
        Private ReadOnly mPocet As Int16

        Friend Sub New(ByVal TypLuzka As TypyLuzek, ByVal Pocet As Integer)
            Me.mTypLuzka = TypLuzka
            Me.mPocet = Pocet
        End Sub

        ReadOnly Property TypLuzka As TypyLuzek
            Get
                Return Me.mTypLuzka
            End Get
        End Property

        ReadOnly Property Pocet As Int16
            Get
                Return Me.mPocet
            End Get
        End Property

        ReadOnly Property Popis As String
            Get
                ' Maps the bed type to the text shown in the combo box. For example, Neobsazene
                ' with Pocet 2 gives "Cena při 2 NL". Any type without a case throws
                ' ArgumentException, so a new TypyLuzek value needs its own case here.
                Select Case Me.mTypLuzka
                    Case hotel.TypyLuzek.Standardni
                        Return "Běžná cena"

                    Case hotel.TypyLuzek.Neobsazene
                        Return "Cena při " & Me.mPocet & " NL"

                    Case hotel.TypyLuzek.Pristylka
                        Return "Přistýlka"

                    Case Else
                        Throw New ArgumentException("Neznámý typ lůžka")
                End Select
            End Get
        End Property

    End Class


#End Region

#Region " Vlastnosti "
    ''' <summary>
    ''' One instance shared by all price groups. MaximalniDelka returns it so that callers read the
    ''' same limits the setters enforce.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Int16
        Get
            Return CShort(MyBase.Item("ID"))
        End Get
    End Property

    <cz.solrovan.common.PopisParametru(1430)>
    Public Property UzivatelZrusil As cz.solrovan.sys.clsUzivatel
        Get
            ' A set column is resolved to a user through the shared clsUzivatel collection by its
            ' Int16 ID.
            If Me.Item("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CType(Me.Item("IDUzivateleZrusil"), Int16))
            End If
        End Get
        Set(ByVal value As cz.solrovan.sys.clsUzivatel)
            ' Clearing the user stores DBNull.Value; otherwise only the user's ID goes into the
            ' row. Unlike Luzek, this setter writes directly, without MenimHodnotuPropertky.
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Luzek As Int16?
        Get
            Return CType(Me.Item("Luzek"), Int16?)
        End Get
        Set(ByVal value As Int16?)
            Dim NovaHodnota As Int16? = value
            ' The value stored is NovaHodnota, so any change MenimHodnotuPropertky makes to it
            ' applies. When it returns False, the row is not touched.
            If MyBase.MenimHodnotuPropertky("Luzek", NovaHodnota) Then
                Me.Item("Luzek") = NovaHodnota
            End If
        End Set
    End Property

    Public Property Nazev As [String]
        Get
            Return CStr(MyBase.Item("Nazev"))
        End Get
        Set(ByVal value As [String])
            Dim NovaHodnota As [String] = value
            ' When MenimHodnotuPropertky returns True, the value it hands back replaces the input.
            ' Otherwise the setter returns without writing.
            If MyBase.MenimHodnotuPropertky("Nazev", NovaHodnota) Then value = NovaHodnota Else Return

            ' Cuts the name to 50 characters, matching DelkyRetezcu.Nazev, so a 60-character name
            ' keeps only its first 50. Nothing passes through unchanged.
            If value IsNot Nothing Then value = Left(value, 50)

            Me.Item("Nazev") = value
        End Set
    End Property

    Public Property Zkratka As [String]
        Get
            Return CStr(MyBase.Item("Zkratka"))
        End Get
        Set(ByVal value As [String])
            Dim NovaHodnota As [String] = value
            If MyBase.MenimHodnotuPropertky("Zkratka", NovaHodnota) Then value = NovaHodnota Else Return

            ' Same cut at 10 characters, matching DelkyRetezcu.Zkratka.
            If value IsNot Nothing Then value = Left(value, 10)

            Me.Item("Zkratka") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return CDate(MyBase.Item("Zmeneno"))
        End Get
    End Property

    <common.PopisParametru(102)>
    Public ReadOnly Property Zmenil As sys.clsUzivatel
        Get
            Return common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CType(Me.Item("Zmenil"), Int16))
        End Get
    End Property

    Public Property Zruseno As DateTime?
        Get
            Return CType(Me.Item("Zruseno"), DateTime?)
        End Get
        Set(ByVal value As DateTime?)
            Dim NovaHodnota As DateTime? = value
            ' Same gate as Luzek: NovaHodnota is written only when MenimHodnotuPropertky returns
            ' True.
            If MyBase.MenimHodnotuPropertky("Zruseno", NovaHodnota) Then
                Me.Item("Zruseno") = NovaHodnota
            End If
        End Set
    End Property
#End Region

#Region " Validace "
    ''' <summary>
    ''' Fixed maximum lengths that match the Left cuts in the Nazev and Zkratka setters. The Friend
    ''' constructor keeps creation inside the assembly, and mDelky is the instance in use.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        ReadOnly Property Zkratka As Integer
            Get
                Return 10
            End Get
        End Property
        ReadOnly Property Nazev As Integer
            Get
                Return 50
            End Get
        End Property
    End Class
#End Region

End Class

Public Class colCenoveSkupiny
    Inherits cz.solrovan.common.TableBasedCollection(Of clsCenovaSkupina, Int16)

#Region " Konstruktor "
    ''' <summary>
    ''' Single shared collection over SharedDataTable. It is created once, after the table's default
    ''' view is sorted by Nazev, and returned by DejCenoveSkupiny.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As colCenoveSkupiny = Nothing
    Shared Sub New()
        SharedDataTable.DefaultView.Sort = "Nazev"
        mMyCollection = New colCenoveSkupiny(SharedDataTable)
    End Sub
#End Region

    Public Shared Function DejCenoveSkupiny() As colCenoveSkupiny
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Builds a new collection on each call from the table HotelDB.DejPouziteCenoveSkupiny returns,
    ''' unlike DejCenoveSkupiny, which returns the one shared instance.
    ''' </summary>
    Public Shared Function DejPouziteCenoveSkupiny() As colCenoveSkupiny
        Return New colCenoveSkupiny(HotelDB.DejPouziteCenoveSkupiny)
    End Function

#Region " Konstruktor "
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
#End Region

End Class
