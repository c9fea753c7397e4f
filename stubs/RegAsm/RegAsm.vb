' Stand-in for the .NET Framework's RegAsm.exe: it loads the assembly and calls the methods marked
' ComRegisterFunction (with /unregister, ComUnregisterFunction) of each public type, with that type.
' On this machine it is placed where the installer looks for it, /usr/lib/mono/4.5Regasm.exe.
Imports System.Reflection
Imports System.Runtime.InteropServices

Module RegAsm
    Function Main(args() As String) As Integer
        ' An absolute path here starts with "/" too, so the assembly is the argument that names a file.
        Dim files = args.Where(AddressOf IO.File.Exists).ToList()
        Dim switches = args.Except(files).Select(Function(a) a.ToLower()).ToList()
        If files.Count <> 1 Then
            Console.Error.WriteLine("usage: Regasm.exe [/unregister] [/codebase] [/silent] [/nologo] <assembly>")
            Return 100
        End If
        Dim attribute = If(switches.Contains("/unregister"), GetType(ComUnregisterFunctionAttribute), GetType(ComRegisterFunctionAttribute))
        Try
            For Each type In Assembly.LoadFrom(IO.Path.GetFullPath(files(0))).GetExportedTypes()
                For Each method In type.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).Where(Function(m) m.IsDefined(attribute, False))
                    method.Invoke(Nothing, {type})
                Next
            Next
        Catch ex As Exception
            Console.Error.WriteLine("RegAsm : error : " & If(ex.InnerException, ex).Message)
            Return 100
        End Try
        If Not switches.Contains("/silent") Then Console.WriteLine("Types " & If(attribute Is GetType(ComRegisterFunctionAttribute), "registered", "unregistered") & " successfully")
        Return 0
    End Function
End Module
