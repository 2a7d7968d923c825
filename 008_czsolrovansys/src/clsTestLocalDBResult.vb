''' <summary>
''' Wrapper pro vysledek testu lokalni databaze
''' </summary>
Public Class clsTestLocalDBResult

  ''' <summary>
  ''' Starts False, so a new result reads as failed until it is set.
  ''' </summary>
  Private mJeVseOK As Boolean = False

  Property JeVseOK As Boolean
      Get
          Return Me.mJeVseOK
      End Get
      Set(ByVal value As Boolean)
          Me.mJeVseOK = value
      End Set
  End Property

  Private mDotaz As String

  Property Dotaz As String
      Get
          Return Me.mDotaz
      End Get
      Set(ByVal value As String)
          Me.mDotaz = value
      End Set
  End Property
  ''' <summary>
  ''' Starts as "OK", while Dotaz has no initial value.
  ''' </summary>
  Private mOdpoved As String = "OK"

  Property Odpoved As String
      Get
          Return Me.mOdpoved
      End Get
      Set(ByVal value As String)
          Me.mOdpoved = value
      End Set
  End Property

End Class
