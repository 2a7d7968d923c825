' Represents one row of the Moduly table, an application module with its DLL name, install and
' hidden flags, and a CRC that ties those values to the current database server name. SaveMe
' stamps the CRC for the running process width before saving, and VPoradkuCRC recomputes it for
' both widths to tell whether the row still matches. HashRetezce reproduces the string hash so
' every client gets the same numbers. StylPodmenu maps the DLL name to a submenu style, and
' Prehledy uses that style to pick the module's reports from colPrehledy, caching the query until
' ReloadPrehledu clears it.
Imports cz.solrovan.common

Public Class clsModul
  Inherits DataRowBasedObject

#Region "Náměsíčníci"
  ''' <summary>
  ''' Cache for Prehledy; Nothing means the query is built again on the next read.
  ''' </summary>
  Public mPrehledy As IEnumerable(Of clsPrehled) = Nothing
#End Region

#Region "Németanes"
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
  End Sub
  Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
    MyBase.OnPropertyChanged(PropertyName)
    ' VPoradkuCRC is derived from CRC, so a CRC change is also announced as a VPoradkuCRC change
    ' to anything bound to it.
    If PropertyName = "CRC" Then
      OnPropertyChanged("VPoradkuCRC")
    End If
  End Sub
  Public Overrides ReadOnly Property ToStringP() As String
    Get
      Return Nazev
    End Get
  End Property
#End Region
#Region "Náměsíčníci"
#End Region
#Region "Knihovní funkce"
  Public ReadOnly Property SkupinyPrav() As vcolSkupinyPrav
    Get
      If IsNew Then Return Nothing 'Nemají smysl u nového záznamu!
      ' A Static local in an instance property lives per object, so each saved module creates its
      ' rights-group view once and returns that same view afterwards.
      Static R As New vcolSkupinyPrav(Me)
      Return R
    End Get
  End Property

  Public ReadOnly Property StylPodmenu() As clsPodmenu.StylyPodmenu
    Get
      ' Any DLL name not listed, Nothing included, falls to Sprava, so "Sklady" gives Sklady and
      ' "Xyz" gives Sprava.
      Select Case DLL
        Case "Hotel" : Return clsPodmenu.StylyPodmenu.Ubytovani
        Case "Stravovani" : Return clsPodmenu.StylyPodmenu.Stravovani
        Case "Sklady" : Return clsPodmenu.StylyPodmenu.Sklady
        Case "Prehledy" : Return clsPodmenu.StylyPodmenu.Prehledy
        Case Else : Return clsPodmenu.StylyPodmenu.Sprava
      End Select
    End Get
  End Property

  Public ReadOnly Property Prehledy() As IEnumerable(Of clsPrehled)
    Get
      If IsNew Then Return Nothing
      If mPrehledy Is Nothing Then
        ' Remote users see every report of the module's style, and others see only those not
        ' marked Interni. The query is deferred and runs against colPrehledy each time the result
        ' is enumerated.
        If clsJadroISKAM.GetJadro.PrihlasenyUzivatel.IsRemote Then
          mPrehledy = From x In colPrehledy.DejVsechnyPrehledy Where x.ModulISKAMu = Me.StylPodmenu
        Else
          mPrehledy = From x In colPrehledy.DejVsechnyPrehledy Where x.ModulISKAMu = Me.StylPodmenu And Not x.Interni
        End If
      End If
      Return mPrehledy
    End Get
  End Property

#End Region
#Region "Přímé funkce"
  Public ReadOnly Property VPoradkuCRC As Boolean
    Get
      ' This becomes False when DLL, Instalovan, Skryty or the server name change without a
      ' SaveMe. A CRC stored by a 32-bit or by a 64-bit process is accepted.
      Return CRC = DejSpravneCRC(False) OrElse CRC = DejSpravneCRC(True)
    End Get
  End Property
  Public Sub ReloadPrehledu()
    'Musíme vracet nový IEnumerable
    mPrehledy = Nothing
    ' Raising Prehledy makes bindings read the property again, which rebuilds the query because
    ' the cache was just cleared.
    OnPropertyChanged("Prehledy")
  End Sub

  Private Function DejSpravneCRC(ByVal Sirka64 As Boolean) As Integer
    ' The DLL-name hash, the server-name hash and one of two constants each for Instalovan and
    ' Skryty are joined by Xor. Because the two constants of a flag differ, flipping either flag
    ' always changes the result.
    Return HashRetezce(DLL, Sirka64) Xor HashRetezce(clsPripojeni.ServerName, Sirka64) Xor (If(Instalovan, 431242423, 603423232)) Xor (If(Skryty, 278489263, 982937412))
  End Function

  ''' <summary>
  ''' String.GetHashCode of .NET Framework (without randomized hashing) as a 64-bit or a 32-bit
  ''' process gives it, computed alike in every process, so that any client can check a stored CRC.
  ''' </summary>
  Private Shared Function HashRetezce(ByVal Text As String, ByVal Sirka64 As Boolean) As Integer
    ' Orez keeps the low 32 bits of a Long as a signed Int32, emulating unchecked overflow:
    ' &H80000000 becomes -2147483648 and &H100000005 becomes 5.
    Dim Orez = Function(x As Long) CInt((x And &H7FFFFFFFL) - (x And &H80000000L))
    Dim n As Integer = Text.Length
    ' The appended NUL ends the 64-bit loop and keeps each index in range. Text must not be
    ' Nothing, because its Length is read above. For odd lengths, the last Par takes the NUL as
    ' its high half, so "abc" gives Par(2) = AscW("c").
    Dim z As String = Text & ChrW(0)
    ' The 32-bit start value is 5381 * 65536 + 5381 = 352654597, and the 64-bit one is plain 5381.
    Dim h1 As Integer = If(Sirka64, 5381, Orez((5381L << 16) + 5381))
    Dim h2 As Integer = h1
    Dim i As Integer = 0
    If Sirka64 Then
      ' Characters go alternately to h1 and h2, up to the first NUL.
      Do While z(i) <> ChrW(0)
        h1 = Orez(((CLng(h1) << 5) + h1) Xor AscW(z(i)))
        If z(i + 1) = ChrW(0) Then Exit Do
        h2 = Orez(((CLng(h2) << 5) + h2) Xor AscW(z(i + 1)))
        i += 2
      Loop
    Else
      ' Two characters are read as one Int32 (the first in the low half), four a round.
      Dim Par = Function(j As Integer) AscW(z(j)) Or (AscW(z(j + 1)) << 16)
      ' n counts characters not yet consumed. "abcde" runs one round, taking n from 5 to 1, and
      ' then the If below mixes "e" and the NUL into h1.
      Do While n > 2
        h1 = Orez(((CLng(h1) << 5) + h1 + (h1 >> 27)) Xor Par(i))
        h2 = Orez(((CLng(h2) << 5) + h2 + (h2 >> 27)) Xor Par(i + 2))
        i += 4
        n -= 4
      Loop
      If n > 0 Then h1 = Orez(((CLng(h1) << 5) + h1 + (h1 >> 27)) Xor Par(i))
    End If
    ' The two halves are merged as h1 + h2 * 1566083941 and cut back to Int32 by Orez.
    Return Orez(h1 + CLng(h2) * 1566083941)
  End Function

  Public Overrides Sub SaveMe()
    ' Because the CRC is stamped before the base save, each save through this class stores a CRC
    ' that matches the current values and the running process width.
    CRC = DejSpravneCRC(Environment.Is64BitProcess)
    MyBase.SaveMe()
  End Sub
#End Region
#Region " Pravidla tř."
  Private Shared ReadOnly mDelky As New DelkyRetezcu
#End Region
#Region "DB"
  Protected Overrides Function GetLoadParams() As LoadParams
    Dim L As New LoadParams
    L.LoadCommandForAllMembers = "SELECT * FROM Moduly WHERE 1=1"
    L.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Moduly"
    L.PrimaryKeyNameForQuery = "ID"
    L.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
    L.ConnectionName = "System"
    L.TableName = "Moduly"
    L.HasValue = True
    L.HasColumnZmenil = True
    L.HasColumnZmeneno = True
    L.CollectionName = "colModuly"
    UpravLoadParams(L)
    Return L
  End Function

  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
  Sub New()
  End Sub

#End Region
#Region "Vrstva vlastností"
  Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

#Region " Sloupce DB "
  Public Property CRC() As Integer
    Get
      Return DirectCast(Me("CRC"), Integer)
    End Get
    Set(ByVal value As Integer)
      If MenimHodnotuPropertky("CRC", value) Then
        Me("CRC") = value
      End If
    End Set
  End Property
  Public Property DLL() As String
    Get
      Return DirectCast(Me("DLL"), String)
    End Get
    Set(ByVal value As String)
      If MenimHodnotuPropertky("DLL", value) Then
        If value IsNot Nothing Then
          ' The cut to 50 characters comes after the change check, and the CRC is later computed
          ' from this cut, stored name.
          value = Left(value, mDelky.DLL)
        End If
        Me("DLL") = value
      End If
    End Set
  End Property
  Public ReadOnly Property ID() As Short
    Get
      Return CShort(Me("ID"))
    End Get
  End Property
  Public Property Instalovan() As Boolean
    Get
      Return DirectCast(Me("Instalovan"), Boolean)
    End Get
    Set(ByVal value As Boolean)
      If MenimHodnotuPropertky("Instalovan", value) Then
        Me("Instalovan") = value
      End If
    End Set
  End Property
  Public Property Nazev() As String
    Get
      Return DirectCast(Me("Nazev"), String)
    End Get
    Set(ByVal value As String)
      If MenimHodnotuPropertky("Nazev", value) Then
        If value IsNot Nothing Then
          value = Left(value, mDelky.Nazev)
        End If
        Me("Nazev") = value
      End If
    End Set
  End Property
  Public Property Skryty() As Boolean
    Get
      Return DirectCast(Me("Skryty"), Boolean)
    End Get
    Set(ByVal value As Boolean)
      If MenimHodnotuPropertky("Skryty", value) Then
        Me("Skryty") = value
      End If
    End Set
  End Property
  Public Property Staly() As Boolean
    Get
      Return DirectCast(Me("Staly"), Boolean)
    End Get
    Set(ByVal value As Boolean)
      If MenimHodnotuPropertky("Staly", value) Then
        Me("Staly") = value
      End If
    End Set
  End Property
  Public ReadOnly Property Zmeneno() As Date
    Get
      Return CDate(Me("Zmeneno"))
    End Get
  End Property
  <PopisParametru(102)> Public ReadOnly Property Zmenil() As clsUzivatel
    Get
      Return colUzivatele.DejUzivatele.GetItem(CShort(Me("Zmenil")))
    End Get
  End Property
#End Region

#End Region

  Public Class DelkyRetezcu
    Friend Sub New()
    End Sub
    Public ReadOnly Property Nazev() As Integer
      Get
        Return 50
      End Get
    End Property
    Public ReadOnly Property DLL() As Integer
      Get
        Return 50
      End Get
    End Property
  End Class
End Class
