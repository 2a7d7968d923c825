''' <summary>
''' Popis vlastnosti pro metadata, přehledy a rychlé odkazy: číslo textu (Popis je jeho text) a
''' posun významu (VyznamOffset) pro pořadí odkazů.
''' </summary>
<AttributeUsage(AttributeTargets.All, AllowMultiple:=False)>
Public Class PopisParametru
    Inherits Attribute

    Public ReadOnly Property ID As Integer
    Public ReadOnly Property VyznamOffset As Integer

    Public Sub New(ByVal ID As Integer)
        Me.New(ID, 0)
    End Sub
    Public Sub New(ByVal ID As Integer, ByVal VyznamOffset As Integer)
        Me.ID = ID
        Me.VyznamOffset = VyznamOffset
    End Sub

    Public ReadOnly Property Popis As String
        Get
            Return Roos.GRS(ID)
        End Get
    End Property
End Class

''' <summary>Třída nebo vlastnost se nenabízí do metadat šablon a přehledů.</summary>
<AttributeUsage(AttributeTargets.All, AllowMultiple:=False)>
Public Class NenabizetDoMetadat
    Inherits Attribute
End Class

''' <summary>Vlastnost se nenabízí v rychlých odkazech vyhledávání.</summary>
<AttributeUsage(AttributeTargets.All, AllowMultiple:=False)>
Public Class NenabizetVBlesku
    Inherits Attribute
End Class
