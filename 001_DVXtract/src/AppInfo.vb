Imports System.Reflection

Friend Module AppInfo
    Public Function GetAppVersionString() As String
        Try
            ' 1) Prefer the entry assembly (your WPF app)
            Dim asm = System.Reflection.Assembly.GetEntryAssembly()
            If asm Is Nothing Then
                ' 2) Fall back to the executing assembly
                asm = System.Reflection.Assembly.GetExecutingAssembly()
            End If

            ' 3) Prefer InformationalVersion
            Dim info = asm.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()?.InformationalVersion

            ' 4) Strip source revision metadata if present (e.g. "1.0.0.7+abcdef")
            If Not String.IsNullOrEmpty(info) Then
                Dim plus = info.IndexOf("+"c)
                ' Only cut when "+" is past index zero, so a leading "+" never leaves an empty
                ' version.
                If plus > 0 Then info = info.Substring(0, plus)
            End If

            ' A missing informational attribute still returns here, with no version text after the
            ' name.
            Return $"DVXtract {info}"
        Catch
            ' Absolute last resort: if something goes very wrong, still don't show junk.
        End Try

        ' Reached only when reflection throws.
        Return "DVXtract (version unknown)"
    End Function
End Module
