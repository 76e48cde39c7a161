' Stand-in for GetObject(PathName): Mono has no COM, so its file monikers fail. The file is
' opened in the Word stand-in (stubs/Word) instead. Being in the global namespace, this module
' is found before Microsoft.VisualBasic's GetObject.
Public Module GetObjectStandIn
    Public Function GetObject(PathName As String) As Object
        Return New Microsoft.Office.Interop.Word.Application().Documents.Open(PathName)
    End Function
End Module
