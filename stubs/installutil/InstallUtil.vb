' Stand-in for InstallUtil.exe, the host that runs an assembly's installers. Mono's installutil takes no
' /name=value parameters and hands its installers an empty context. This one runs
'   installutil [/u] [/name=value ...] assembly.dll
' like InstallUtil: each public Installer class marked RunInstaller(True) gets the name=value pairs in
' Context.Parameters; Install then Commit, or Rollback when Install fails; with /u, Uninstall. The
' assemblies that the installers ask for by name are found beside theirs.
Imports System.Collections
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Reflection

Module InstallUtil
    Function Main(ByVal args As String()) As Integer
        Dim uninstall As Boolean = False
        Dim assemblyPath As String = Nothing
        Dim context As New InstallContext()
        For Each arg As String In args
            If arg = "/u" OrElse arg = "-u" OrElse arg = "/uninstall" Then
                uninstall = True
            ElseIf (arg.StartsWith("/") OrElse arg.StartsWith("-")) AndAlso arg.Contains("=") Then
                context.Parameters(arg.Substring(1, arg.IndexOf("=") - 1)) = arg.Substring(arg.IndexOf("=") + 1)
            Else
                assemblyPath = arg
            End If
        Next
        If assemblyPath Is Nothing Then
            Console.WriteLine("Usage: installutil [/u] [/name=value ...] assembly.dll")
            Return 1
        End If
        Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(assemblyPath))
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender As Object, e As ResolveEventArgs) As Assembly
                Dim candidate As String = Path.Combine(folder, New AssemblyName(e.Name).Name + ".dll")
                Return If(File.Exists(candidate), Assembly.LoadFrom(candidate), Nothing)
            End Function
        For Each type As Type In Assembly.LoadFrom(assemblyPath).GetExportedTypes()
            Dim runInstaller As RunInstallerAttribute = CType(Attribute.GetCustomAttribute(type, GetType(RunInstallerAttribute)), RunInstallerAttribute)
            If runInstaller Is Nothing OrElse Not runInstaller.RunInstaller OrElse Not GetType(Installer).IsAssignableFrom(type) Then
                Continue For
            End If
            Dim installer As Installer = CType(Activator.CreateInstance(type), Installer)
            installer.Context = context
            Dim state As New Hashtable()
            Try
                If uninstall Then
                    installer.Uninstall(state)
                Else
                    installer.Install(state)
                    installer.Commit(state)
                End If
            Catch ex As Exception
                Console.WriteLine(type.FullName + ": " + ex.ToString())
                If Not uninstall Then
                    installer.Rollback(state)
                    Console.WriteLine("The install was rolled back.")
                End If
                Return 1
            End Try
            Console.WriteLine(type.FullName + (If(uninstall, ": uninstalled.", ": installed.")))
        Next
        Return 0
    End Function
End Module
