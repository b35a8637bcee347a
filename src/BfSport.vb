''' <summary>
''' Pairs a sport name with its integer id. Both are set by the constructor and can be changed
''' afterwards through the read-write properties.
''' </summary>
Public Class BfSport
  Private sport_ As String
  Private sportId_ As Integer

  Public Sub New(sportValue As String, sportIdValue As Integer)
    sport_ = sportValue
    sportId_ = sportIdValue
  End Sub

  Public Property sport() As String
    Get
      Return sport_
    End Get
    Set(value As String)
      sport_ = value
    End Set
  End Property

  Public Property sportId() As Integer
    Get
      Return sportId_
    End Get
    Set(value As Integer)
      sportId_ = value
    End Set
  End Property
End Class
