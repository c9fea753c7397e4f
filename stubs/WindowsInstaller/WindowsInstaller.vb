' Stand-in for Windows Installer running the setup's custom actions. "install" copies the add-in's
' files (the package, next to this program) into the target folder as the MSI does, then runs
' CustomInstaller's Install and Commit, and Rollback when either throws. "uninstall" runs Uninstall
' and removes the copied files.
Imports System.Configuration.Install
Imports System.IO
Imports CustomSetupActions

Public Module WindowsInstaller
    ''' <summary>The files the MSI places in the target folder; Excel.exe holds the interop types.</summary>
    Public ReadOnly Payload As String() = {"xCELLhash.dll", "Excel.exe", "license.xml"}

    Public Function Main(args() As String) As Integer
        If args.Length < 2 OrElse args.Length > If(args(0) = "install", 3, 2) OrElse Not {"install", "uninstall"}.Contains(args(0)) Then
            Console.Error.WriteLine("usage: WindowsInstaller.exe install <target folder> [source folder]" & vbNewLine & "       WindowsInstaller.exe uninstall <target folder>")
            Return 2
        End If
        Try
            If args(0) = "install" Then
                Directory.CreateDirectory(args(1))
                For Each name In Payload.Where(Function(n) File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, n)))
                    File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(args(1), name), True)
                Next
                Install(args(1), If(args.Length = 3, args(2), Directory.GetCurrentDirectory()))
            Else
                Uninstall(args(1))
                For Each name In Payload
                    File.Delete(Path.Combine(args(1), name))
                Next
            End If
            Console.WriteLine(args(0) & " completed.")
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(args(0) & " failed and was rolled back: " & ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Install, then Commit; Rollback when either throws, and the failure is passed on.</summary>
    Public Sub Install(target As String, source As String)
        Dim setup = NewInstaller(target, source)
        Dim state As New Hashtable
        Try
            setup.Install(state)
            setup.Commit(state)
        Catch
            setup.Rollback(state)
            Throw
        End Try
    End Sub

    Public Sub Uninstall(target As String)
        NewInstaller(target, target).Uninstall(New Hashtable)
    End Sub

    ''' <summary>
    ''' The custom actions with the parameters the setup passes: /DfltLocation="[TARGETDIR]\" and
    ''' /InstPth="[SourceDir]\", where both folders end in a separator. Mono's InstallContext would
    ''' keep the leading "/" of such a parameter and lower the case of its value, so they are set here.
    ''' </summary>
    Private Function NewInstaller(target As String, source As String) As CustomInstaller
        Dim folder = Function(p As String) Path.GetFullPath(p).TrimEnd("/"c, "\"c) & "/\"
        Dim context As New InstallContext()
        context.Parameters("DfltLocation") = folder(target)
        context.Parameters("InstPth") = folder(source)
        Return New CustomInstaller With {.Context = context}
    End Function
End Module
