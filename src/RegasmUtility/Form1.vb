Option Explicit On 
Option Strict On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection


Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class

Module RegNetAssembly

    ' The main entry point for the application.
    ' Registers an assembly for use from COM
    ' usage: RegNet /file=SomeDotNetLibrary.dll
    <STAThread()>
    Public Sub Main()

        Dim RegSvcs As New System.Runtime.InteropServices.RegistrationServices()
        Dim assemblyFileName As String
        Dim commandLineArgs() As String
        commandLineArgs = System.Environment.GetCommandLineArgs()

        ' A load or registration failure is written to standard error and ends with exit code 1.
        Try
            ' Element 0 is the program path, and only the first real argument is read.
            If commandLineArgs.Length > 1 Then
                If commandLineArgs(1).StartsWith("/file=") Then
                    ' Six characters is the length of "/file=", so "/file=Lib.dll" yields
                    ' "Lib.dll".
                    assemblyFileName = commandLineArgs(1).Substring(6)
                    If File.Exists(assemblyFileName) Then
                        ' SetCodeBase records the file's location, so COM can load the
                        ' assembly from where it lies.
                        RegSvcs.RegisterAssembly(Assembly.LoadFile(Path.GetFullPath(assemblyFileName)), AssemblyRegistrationFlags.SetCodeBase)
                    End If
                Else
                    assemblyFileName = commandLineArgs(1)
                    If File.Exists(assemblyFileName) Then
                        RegSvcs.RegisterAssembly(Assembly.LoadFile(Path.GetFullPath(assemblyFileName)), AssemblyRegistrationFlags.SetCodeBase)
                    End If
                End If
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Environment.ExitCode = 1
        End Try

    End Sub

End Module
