Namespace Global.Quaratia.Ubiquity.WordResources

  ''' <summary>
  ''' Reaches Word through late-bound automation.
  ''' </summary>
  Public Class WordWrapper

    ''' <summary>
    ''' A new Word application each time it is read.
    ''' </summary>
    Public Shared ReadOnly Property WordApplication() As Object
      Get
        Return CreateObject("Word.Application")
      End Get
    End Property

  End Class

End Namespace
