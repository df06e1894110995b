''' <summary>
''' Hands CloseHelperApp the processing result when the command line loads, and False afterwards.
''' </summary>
Module Module1

    Sub Main()
        Dim WordProcessor As New CWordProcessor()

        If WordProcessor.WordHelperLoadCMD() Then
            WordProcessor.CloseHelperApp(WordProcessor.ProcessWordFile())
        End If

        WordProcessor.CloseHelperApp(False)
    End Sub

End Module
