' Reports an installed program whose DisplayName in the uninstall registry matches a wildcard
' pattern for one edition, provided its version number is above 12. InstallResults has
' SearchRegedit scan the native uninstall key under HKEY_LOCAL_MACHINE, and scans the Wow6432Node
' copy of that key only when no matching name comes back. SearchRegedit returns the name and
' version through ByRef arguments, and InstallResults turns them into at most one SearchParameter.
Imports Std
Imports System.Data.SqlClient
Imports Microsoft.Win32

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic

Public Class UFCJT3PlusSQL
    Inherits InstallFinderBase

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)

        '本方法用于搜索软件在注册表中的安装信息
        Dim strDisplayVersion As String = ""
        Dim strDisplayName As String = ""
        Dim listResults As System.Collections.Generic.List(Of Std.SearchParameter)

        listResults = New Generic.List(Of Std.SearchParameter)
        If listResults.Count = 0 Then
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*普及版*", strDisplayName, strDisplayVersion)
            ' The fallback depends on the name alone: a name match whose version is empty, or is
            ' not above 12, ends the search without trying the Wow6432Node key.
            If strDisplayName <> "" And strDisplayName.Contains("普及版") Then
                If strDisplayVersion <> "" Then
                    ' The first five characters of the version are converted to a number and
                    ' must be more than 12. For example, "13.00.1234" gives "13.00", which is
                    ' 13 and passes. A shorter version is read whole, and "13.0.1" gives 13 too.
                    If Val(Left(strDisplayVersion, 5)) > 12 Then listResults.Add(New SearchParameter(IIf(strDisplayVersion = "", strDisplayName, strDisplayName & " V" & strDisplayVersion), ""))
                End If
            Else      '(Registry canot Found keys)
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*普及版*", strDisplayName, strDisplayVersion)
                If strDisplayName <> "" And strDisplayName.Contains("普及版") Then
                    If strDisplayVersion <> "" Then
                        If Val(Left(strDisplayVersion, 5)) > 12 Then listResults.Add(New SearchParameter(IIf(strDisplayVersion = "", strDisplayName, strDisplayName & " V" & strDisplayVersion), ""))
                    End If
                End If
            End If
        End If
        Return listResults
    End Function
    ''' <summary>
    ''' Scans each subkey of registryPath and stops at the first whose DisplayName matches LikeName
    ''' and whose trimmed DisplayVersion is non-empty. A name match with an empty version still
    ''' fills both outputs, so they may end up holding that name with an empty version.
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
        Try
            Dim keyNames As String() = uninstallKey.GetSubKeyNames()
            For i As Integer = 0 To keyNames.Length - 1
                keyGuid = keyNames(i)
                ' Keeps at most one entry key open at a time, and the Finally block closes the
                ' last one and the parent key.
                If entryKey IsNot Nothing Then entryKey.Close()
                entryKey = uninstallKey.OpenSubKey(keyGuid)
                productName = ""
                productName = entryKey.GetValue("DisplayName")
                If Not productName Like LikeName Then Continue For
                DisplayName = productName
                DisplayVersion = entryKey.GetValue("DisplayVersion", "").ToString().Trim()
                If DisplayVersion <> "" Then

                    ' Strips the version from the name before any leading V is removed, so "Name
                    ' 13.00" with version "13.00" yields "Name".
                    If DisplayName.Contains(DisplayVersion) Then
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim()
                    End If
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
