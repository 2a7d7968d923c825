''' <summary>
''' Lokalizované texty podle čísla. GRS vrací číslo textu v hranatých závorkách (a připojené
''' přípony); roos.dat (v repozitáři není) nečte ani nedekóduje, ani když je nasazený, a texty nevymýšlí.
''' </summary>
Public Module Roos

    ''' <summary>Jazyk programu (název kultury).</summary>
    Public Property Culture As String = Globalization.CultureInfo.CurrentUICulture.Name

    ''' <summary>Jazyk právě tisknuté šablony; Nothing znamená jazyk programu.</summary>
    Public Property TemplateCulture As String

    Public Function GRS(ByVal ID As Integer, ByVal ParamArray Pripony() As String) As String
        Return "[" & ID & "]" & String.Concat(Pripony)
    End Function

End Module

''' <summary>Jiné jméno pro Roos.GRS.</summary>
Public Class Belviro
    Public Shared Function GRS(ByVal ID As Integer, ByVal ParamArray Pripony() As String) As String
        Return Roos.GRS(ID, Pripony)
    End Function
End Class

''' <summary>Čísla systémových textů.</summary>
Public Enum SystemTexts
    NEGET
    [GET]
    DEV
End Enum
