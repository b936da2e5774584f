''' <summary>
''' Runs the three finders against the registry as it is and prints what each one reports.
''' </summary>
Module Program

    Sub Main()
        Dim finders As InstallFinderBase() = {New StandardEditionInstallFinder(), New UFCJT3PlusSQL(), New UFCJT3ProSQL()}
        For Each finder As InstallFinderBase In finders
            Console.WriteLine(finder.GetType().Name)
            For Each result As SearchParameter In finder.GetInstallResults()
                Console.WriteLine("  " & result.Text & " | " & result.Value)
            Next
        Next
    End Sub

End Module
