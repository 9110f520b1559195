Imports System.Runtime.InteropServices

''' <summary>
''' Gives a program started by a test its command line: Environment.GetCommandLineArgs() then
''' returns these words (set through Mono's runtime).
''' </summary>
Public Module CommandLine
    <DllImport("__Internal")>
    Private Function mono_runtime_set_main_args(ByVal argc As Integer, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> ByVal argv As String()) As Integer
    End Function

    Public Sub SetCommandLine(ByVal szCommand As String)
        Dim szArgs As String() = szCommand.Trim().Split(" "c)
        mono_runtime_set_main_args(szArgs.Length, szArgs)
    End Sub
End Module
