' Looks up an installed program's uninstall entry in the local-machine registry and turns it into
' at most one search result. InstallResults first searches the native Uninstall key with a Like
' pattern, and searches the Wow6432Node view only when that finds no name containing the edition
' text. SearchRegedit hands back the first matching entry's name and version through ByRef
' parameters, which stay empty when nothing matches.
Imports Std
Imports Microsoft.Win32

Public Class StandardEditionInstallFinder
    Inherits InstallFinderBase

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Dim strDisplayVersion As String = ""
        Dim strDisplayName As String = ""
        Dim results As New List(Of SearchParameter)
        If results.Count = 0 Then

            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*标准版*", strDisplayName, strDisplayVersion)
            If strDisplayName <> "" And strDisplayName.Contains("标准版") Then
                If strDisplayVersion <> "" Then
                    ' Val reads the leading number of the first five characters, so "16.0.1" gives
                    ' "16.0." and then 16, which passes; "12.3" gives 12, which is rejected.
                    If Val(Left(strDisplayVersion, 5)) > 12 Then

                        results.Add(New SearchParameter(IIf(strDisplayVersion = "", strDisplayName, strDisplayName & " V" & strDisplayVersion), ""))
                    End If
                End If
            Else
                ' Reached when the native view gave no usable name; a failed match here leaves the
                ' earlier values, which fail this check again.
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*标准版*", strDisplayName, strDisplayVersion)
                If strDisplayName <> "" And strDisplayName.Contains("标准版") Then
                    If strDisplayVersion <> "" Then
                        If Val(Left(strDisplayVersion, 5)) > 12 Then

                            results.Add(New SearchParameter(IIf(strDisplayVersion = "", strDisplayName, strDisplayName & " V" & strDisplayVersion), ""))
                        End If
                    End If
                End If
            End If

        End If
        Return results
    End Function

    ''' <summary>
    ''' 查询注册表
    ''' </summary>
    Private Shared Sub SearchRegedit(registryPath As String, LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim entryKey As RegistryKey = Nothing
        Dim uninstallKey As RegistryKey = Registry.LocalMachine.OpenSubKey(registryPath)
        If uninstallKey Is Nothing Then
            Return
        End If
        Try
            Dim keyNames As String() = uninstallKey.GetSubKeyNames()
            For Each keyStr As String In keyNames
                ' Closing the previous subkey before opening the next keeps only one entry open;
                ' the Finally block closes the last one.
                If entryKey IsNot Nothing Then
                    entryKey.Close()
                End If
                entryKey = uninstallKey.OpenSubKey(keyStr)
                Dim productName As String = ""
                productName = CStr(entryKey.GetValue("DisplayName"))
                ' Entries without a matching DisplayName are skipped; an error here ends the
                ' search silently through the empty Catch.
                If Not productName Like LikeName Then

                    Continue For
                End If
                ' A match with no version is recorded but the loop keeps going, so a later match
                ' may overwrite it.
                DisplayName = productName
                DisplayVersion = entryKey.GetValue("DisplayVersion", "").ToString.Trim

                '直接返回
                If DisplayVersion <> "" Then
                    If DisplayName.Contains(DisplayVersion) Then
                        ' Strips the version from the name, so "Foo V16.0" with version "V16.0"
                        ' becomes "Foo".
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                    End If

                    If DisplayVersion.ToUpper.StartsWith("V") Then
                        ' Drops a leading V or v, so "V16.0" becomes "16.0".
                        DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    End If


                    Exit For
                End If

            Next
        Catch
        Finally
            If uninstallKey IsNot Nothing Then
                uninstallKey.Close()
            End If
            If entryKey IsNot Nothing Then
                entryKey.Close()
            End If
        End Try
    End Sub

End Class
