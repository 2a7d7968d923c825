''' <summary>
''' Byte-coded intervals; undefined is 0 and the others have fixed codes.
''' </summary>
Public Enum Intervaly As Byte

	undefined = 0
	Denne = 100
	Mesicne = 109
	Tydne = 119

End Enum
