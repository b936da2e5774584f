' Reports an installed program whose DisplayName in the uninstall registry matches a wildcard
' pattern for one edition, using the same two-step search as UFCJT3PlusSQL with a different
' pattern and edition check. InstallResults looks in the native uninstall key first, and looks in
' the Wow6432Node key only when no matching name is found. It then adds one SearchParameter if Val
' reads the version as above 12. SearchRegedit does the scan and reports through ByRef arguments.
Imports Std
Imports System.Data.SqlClient
Imports Microsoft.Win32

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic

Public Class UFCJT3ProSQL
    Inherits InstallFinderBase

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)

        '本方法用于搜索软件在注册表中的安装信息
        Dim strDisplayVersion As String = ""
        Dim strDisplayName As String = ""
        Dim listResults As System.Collections.Generic.List(Of Std.SearchParameter)

        listResults = New Generic.List(Of Std.SearchParameter)
        ' Count is always 0 on a freshly created list, so this block always runs.
        If listResults.Count = 0 Then
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*专业版*", strDisplayName, strDisplayVersion)
            If strDisplayName <> "" And strDisplayName.Contains("专业版") Then
                If strDisplayVersion <> "" Then
                    ' The first five characters are converted to a number and compared with
                    ' 12. For example, "15.00.0100" gives "15.00", which is 15 and is reported
                    ' as the name plus " V15.00.0100". A shorter version is read whole, and
                    ' "15.0.1" gives 15 too.
                    If Val(Left(strDisplayVersion, 5)) > 12 Then listResults.Add(New SearchParameter(IIf(strDisplayVersion = "", strDisplayName, strDisplayName & " V" & strDisplayVersion), ""))
                End If
            Else      '(Registry canot Found keys)
                ' Reached when the first search returned no name, or returned one without the
                ' edition text.
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*专业版*", strDisplayName, strDisplayVersion)
                If strDisplayName <> "" And strDisplayName.Contains("专业版") Then
                    If strDisplayVersion <> "" Then
                        ' The check is numeric, so "12.30.0001" gives 12.3 and passes, while
                        ' "12.00.0001" gives 12 and fails.
                        If Val(Left(strDisplayVersion, 5)) > 12 Then listResults.Add(New SearchParameter(IIf(strDisplayVersion = "", strDisplayName, strDisplayName & " V" & strDisplayVersion), ""))
                    End If
                End If
            End If
        End If
        Return listResults
    End Function
    ''' <summary>
    ''' Returns at the first subkey whose DisplayName matches LikeName and whose trimmed
    ''' DisplayVersion is non-empty. Otherwise the outputs hold the last name match, if there was
    ''' one, with an empty version.
    ''' </summary>
    Private Shared Sub SearchRegedit(ByVal registryPath As String, ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        '查询注册表地址
        '查询到的软件名称
        '查询到的软件版本
        Dim entryKey As RegistryKey = Nothing
        Dim uninstallKey As RegistryKey = Registry.LocalMachine.OpenSubKey(registryPath)
        If uninstallKey Is Nothing Then Exit Sub
        Dim keyGuid As String
        Dim productName As String
        ' Any exception, such as calling GetValue after OpenSubKey returns Nothing, ends the scan
        ' silently and leaves the outputs as they were set so far.
        Try
            Dim keyNames As String() = uninstallKey.GetSubKeyNames()
            For i As Integer = 0 To keyNames.Length - 1
                keyGuid = keyNames(i)
                If entryKey IsNot Nothing Then entryKey.Close()
                entryKey = uninstallKey.OpenSubKey(keyGuid)
                productName = ""
                productName = entryKey.GetValue("DisplayName")
                If Not productName Like LikeName Then Continue For
                DisplayName = productName
                DisplayVersion = entryKey.GetValue("DisplayVersion", "").ToString().Trim()
                If DisplayVersion <> "" Then

                    If DisplayName.Contains(DisplayVersion) Then
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim()
                    End If
                    ' A leading V or v is dropped, so "V15.00" becomes "15.00" and can pass the
                    ' caller's Val check, where "V15.00" would read as 0.
                    If DisplayVersion.ToUpper().StartsWith("V") Then
                        DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    End If
                    Exit Sub
                End If
            Next
        Catch
        Finally
            If uninstallKey IsNot Nothing Then uninstallKey.Close()
            If entryKey IsNot Nothing Then entryKey.Close()
        End Try
    End Sub
End Class
