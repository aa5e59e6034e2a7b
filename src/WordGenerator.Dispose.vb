' Disposing the package saves and closes the document built so far.
Partial Public Class WordGenerator
  Implements IDisposable

  Public Sub Dispose() Implements IDisposable.Dispose
    doc.Dispose()
  End Sub

End Class
