' Stand-in, not part of these sources: the hidden-string class that Global.a.bj(n) calls in
' src/My/Resources/Resources.Designer.vb. It decodes nothing and always throws. No job reads the
' resources behind those strings (the resource manager, Logo, Sfondo, Zona_Sismica).
Namespace Global

  Friend Class a

    Friend Shared Function bj(id As Integer) As String
      Throw New NotSupportedException("String " & id & " is hidden and not part of these sources.")
    End Function

  End Class

End Namespace
