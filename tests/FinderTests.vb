Imports Microsoft.Win32
Imports Std
Imports TelraRia
Imports Xunit

''' <summary>
''' Runs the finders against Mono's registry store, kept in a fresh temporary folder. All tests
''' share it, so they stay in this one class and do not run in parallel.
''' </summary>
Public Class FinderTests
    Implements IDisposable

    Private Const Native As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"
    Private Const Wow As String = "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"
    ''' <summary>
    ''' The trailing space makes Product &amp; edition yield the prefix, a space, then the edition
    ''' suffix.
    ''' </summary>
    Private Const Product As String = "畅捷通T+ "
    Private ReadOnly added As New List(Of String)

    ''' <summary>
    ''' Pairs each finder type with the edition suffix its reported name must carry.
    ''' </summary>
    Public Shared ReadOnly Property Editions As New TheoryData(Of Type, String) From {
        {GetType(StandardEditionInstallFinder), "标准版"},
        {GetType(UFCJT3PlusSQL), "普及版"},
        {GetType(UFCJT3ProSQL), "专业版"}}

    Shared Sub New()
        ' The shared constructor runs once, before any test touches Registry, so every test in the
        ' run uses the one random folder named here.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()))
    End Sub

    Private Sub AddEntry(list As String, name As String, version As String, Optional keyName As String = Nothing)
        ' Without keyName each entry gets a fresh braced GUID key, so entries never collide; a
        ' given keyName lets a test fix which key holds which entry.
        Dim path As String = list & "\" & If(keyName, Guid.NewGuid().ToString("B"))
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(path)
            key.SetValue("DisplayName", name)
            ' A Nothing version leaves DisplayVersion absent, which the ordering test uses for a
            ' matching entry without a version.
            If version IsNot Nothing Then key.SetValue("DisplayVersion", version)
        End Using
        ' Recorded so RemoveEntries, and Dispose after a failed assert, delete every key this test
        ' created.
        added.Add(path)
    End Sub

    Private Sub RemoveEntries()
        For Each path As String In added
            ' Passing False means a path already gone, or listed twice, is skipped rather than
            ' throwing.
            Registry.LocalMachine.DeleteSubKeyTree(path, False)
        Next
        added.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveEntries()
    End Sub

    Private Shared Function Run(finder As Type) As List(Of SearchParameter)
        ' The cast and CreateInstance need a public parameterless constructor on a type deriving
        ' from InstallFinderBase.
        Return CType(Activator.CreateInstance(finder), InstallFinderBase).GetInstallResults()
    End Function

    <Theory>
    <MemberData(NameOf(Editions))>
    Public Sub ReportsItsEdition(finder As Type, edition As String)
        ' Each pass adds, runs and removes its own entries, so the report text follows the stored
        ' DisplayVersion: "13.1" must come back as the name plus " V13.1".
        For Each version As String In {"13.00.0100", "13.1", "13.0.1"}
            AddEntry(Native, "Other Program", "20.0")
            AddEntry(Native, Product & edition, version)

            Dim results As List(Of SearchParameter) = Run(finder)

            Assert.Equal(1, results.Count)
            Assert.Equal(Product & edition & " V" & version, results(0).Text)
            Assert.Equal("", results(0).Value)
            RemoveEntries()
        Next
    End Sub

    <Theory>
    <MemberData(NameOf(Editions))>
    Public Sub FindsItsEntryAfterOtherMatchingEntries(finder As Type, edition As String)
        Dim entries As String(,) = {{Product & edition, Nothing}, {Product & "工具", "20.0"}, {Product & edition, "13.00.0100"}}
        ' The store lists keys in an order of its own, so each entry takes each key in turn.
        For shift As Integer = 0 To 2
            For i As Integer = 0 To 2
                ' With shift = 1, key {0} holds the "工具" entry, {1} the versioned edition entry
                ' and {2} the versionless one.
                AddEntry(Native, entries((i + shift) Mod 3, 0), entries((i + shift) Mod 3, 1), "{" & i & "}")
            Next
            Assert.Equal(Product & edition & " V13.00.0100", Run(finder).Single().Text)
            RemoveEntries()
        Next
    End Sub

    <Theory>
    <InlineData(GetType(StandardEditionInstallFinder), "标准版", "专业版")>
    <InlineData(GetType(UFCJT3PlusSQL), "普及版", "标准版")>
    <InlineData(GetType(UFCJT3ProSQL), "专业版", "普及版")>
    Public Sub SkipsVersion12AndOtherEditions(finder As Type, edition As String, otherEdition As String)
        ' A 12.x version of the right edition is not reported.
        AddEntry(Native, Product & edition, "12.00.0100")
        Assert.Empty(Run(finder))
        RemoveEntries()

        ' A 13.x version of another edition is not reported either.
        AddEntry(Native, Product & otherEdition, "13.00.0100")
        Assert.Empty(Run(finder))
    End Sub

    <Theory>
    <MemberData(NameOf(Editions))>
    Public Sub Searches32BitListOnlyWithoutNativeName(finder As Type, edition As String)
        AddEntry(Wow, Product & edition, "14.00.0100")
        Assert.Equal(Product & edition & " V14.00.0100", Run(finder).Single().Text)

        ' Once the native list holds the name, even with a skipped 12.x version, the 32-bit entry
        ' is no longer reported.
        AddEntry(Native, Product & edition, "12.00.0100")
        Assert.Empty(Run(finder))
    End Sub

    <Theory>
    <MemberData(NameOf(Editions))>
    Public Sub TakesVersionOutOfNameAndDropsLeadingV(finder As Type, edition As String)
        ' The name already ends in the version and DisplayVersion starts with "V", yet the report
        ' holds a single " V".
        AddEntry(Native, Product & edition & " V13.00.0100", "V13.00.0100")

        Assert.Equal(Product & edition & " V13.00.0100", Run(finder).Single().Text)
    End Sub

End Class
