''' <summary>
''' Event arguments carrying a single text message, set by the constructor.
''' </summary>
Public Class MessageEventArgs
  Inherits System.EventArgs

  Public Message As String

  Sub New(ByVal message As String)
    Me.Message = message
  End Sub
End Class
