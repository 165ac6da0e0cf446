''' <summary>
''' Turns an ItemKind into display text. Kinds a through e each return a fixed string looked up in
''' ResourceCache by its own id. Any other value is passed, together with a fallback resource
''' string, to String.Format.
''' </summary>
Friend Module KindTextMap
    Public Function GetKindText(kind As ItemKind) As String
        Select Case kind
            Case ItemKind.a
                Return ResourceCache.GetString(369540)
            Case ItemKind.b
                Return ResourceCache.GetString(2740)

            Case ItemKind.c
                Return ResourceCache.GetString(4174)

            Case ItemKind.d
                Return ResourceCache.GetString(369544)
            Case ItemKind.e
                Return ResourceCache.GetString(369552)
            Case Else
                Return String.Format(ResourceCache.GetString(369581), kind)

        End Select
    End Function
End Module
