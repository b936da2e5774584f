Imports Std
Imports Microsoft.Win32

Public Class StandardEditionInstallFinder
    Inherits InstallFinderBase

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Dim t2 As String = ""
        Dim t3 As String = ""
        Dim results As New List(Of SearchParameter)
        If results.Count = 0 Then

            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*标准版*", t3, t2)
            If t3 <> "" And t3.Contains("标准版") Then
                If t2 <> "" Then
                    ' The first five characters are read as a number, so "13.000.1" becomes
                    ' "13.00", or 13, which passes; version 12 itself fails.
                    If Val(Left(t2, 5)) > 12 Then

                        results.Add(New SearchParameter(IIf(t2 = "", t3, t3 & " V" & t2), ""))
                    End If
                End If
            Else
                ' The 32-bit registry view is searched only when the native view gave no
                ' standard-edition name.
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*标准版*", t3, t2)
                If t3 <> "" And t3.Contains("标准版") Then
                    If t2 <> "" Then
                        If Val(Left(t2, 5)) > 12 Then

                            results.Add(New SearchParameter(IIf(t2 = "", t3, t3 & " V" & t2), ""))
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
    Private Shared Sub SearchRegedit(strzcb As String, LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim rkroot As RegistryKey = Nothing
        Dim rkTmp As RegistryKey = Registry.LocalMachine.OpenSubKey(strzcb)
        ' Without the key, both ByRef outputs keep their empty values.
        If rkTmp Is Nothing Then
            Return
        End If
        Try
            Dim rkTmpkeys As String() = rkTmp.GetSubKeyNames()
            For Each keyStr As String In rkTmpkeys
                If rkroot IsNot Nothing Then
                    rkroot.Close()
                End If
                rkroot = rkTmp.OpenSubKey(keyStr)
                Dim t1 As String = ""
                t1 = CStr(rkroot.GetValue("DisplayName"))
                If Not t1 Like LikeName Then

                    Continue For
                End If
                DisplayName = t1
                DisplayVersion = rkroot.GetValue("DisplayVersion", "").ToString.Trim

                '直接返回
                If DisplayVersion <> "" Then
                    ' The version is removed from the name so it is not repeated when " V" and
                    ' the version are appended to the result.
                    If DisplayName.Contains(DisplayVersion) Then
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                    End If

                    ' A leading "V" is dropped so the numeric check parses and the result does
                    ' not read "VV".
                    If DisplayVersion.ToUpper.StartsWith("V") Then
                        DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    End If


                    ' The scan stops at the first match that has a version. A match with an
                    ' empty version keeps scanning.
                    Exit For
                End If

            Next
        Catch
        Finally
            If rkTmp IsNot Nothing Then
                rkTmp.Close()
            End If
            If rkroot IsNot Nothing Then
                rkroot.Close()
            End If
        End Try
    End Sub

End Class
