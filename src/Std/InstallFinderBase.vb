Namespace Global.Std

    ''' <summary>
    ''' Base of the install finders: each one searches the registry in InstallResults.
    ''' </summary>
    Public MustInherit Class InstallFinderBase

        Protected MustOverride Function InstallResults() As List(Of SearchParameter)

        ''' <summary>
        ''' Runs the finder and returns what it found.
        ''' </summary>
        Public Function GetInstallResults() As List(Of SearchParameter)
            Return InstallResults()
        End Function

    End Class

End Namespace
