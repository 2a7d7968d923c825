''' <summary>
''' Specific type for letter templates for stays, with nothing added to the base.
''' </summary>
Public Class clsUbytovaciDopisSablona
    Inherits sys.clsDopisSablona

End Class
