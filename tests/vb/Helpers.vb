Imports System.Linq
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' What the tests share: a program's main form started with its command line, the private members
''' of the parts reached by reflection, the message loop pumped and modal forms answered.
''' </summary>
Public Module Helpers
    Private Const Members As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    <DllImport("__Internal")>
    Private Function mono_runtime_set_main_args(ByVal argc As Integer, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> ByVal argv As String()) As Integer
    End Function

    ''' <summary>
    ''' Makes and shows form T as its program does, once Environment.GetCommandLineArgs() returns
    ''' the words of szCommand (set through Mono's runtime); oForms keeps it for disposal.
    ''' </summary>
    Public Function StartForm(Of T As {Form, New})(ByVal szCommand As String, ByVal oForms As List(Of Form)) As Form
        Dim szArgs As String() = szCommand.Trim().Split(" "c)
        mono_runtime_set_main_args(szArgs.Length, szArgs)
        Dim f As New T()
        oForms.Add(f)
        f.Show()
        Return f
    End Function

    Public Function Field(ByVal o As Object, ByVal szName As String) As Object
        Return o.GetType().GetField(szName, Members).GetValue(o)
    End Function

    Public Function Run(ByVal o As Object, ByVal szName As String, ByVal ParamArray args As Object()) As Object
        Return o.GetType().GetMethod(szName, Members).Invoke(o, args)
    End Function

    Public Sub Pump(ByVal iMilliseconds As Integer, Optional ByVal until As Func(Of Boolean) = Nothing)
        Dim tEnd As Date = Now.AddMilliseconds(iMilliseconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While Now < tEnd AndAlso (until Is Nothing OrElse Not until())
    End Sub

    ' Runs job; each modal form it opens (the innermost, when one opens another) is handed to the
    ' next answer, then ended as the menu and the keyboard end themselves.
    Public Sub Answer(ByVal job As Action, ByVal ParamArray answers As Action(Of Form)())
        Dim i As Integer
        Dim oError As Exception = Nothing
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim o As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Visible AndAlso x.Modal)
                                    If o Is Nothing OrElse i = answers.Length Then Return
                                    i += 1
                                    o.DialogResult = DialogResult.None
                                    Try
                                        answers(i - 1)(o)
                                    Catch ex As Exception
                                        oError = ex
                                    End Try
                                    If o.Visible AndAlso o.DialogResult = DialogResult.None Then o.DialogResult = DialogResult.OK
                                End Sub
        oTimer.Start()
        Try
            job()
        Finally
            oTimer.Dispose()
        End Try
        If oError IsNot Nothing Then Throw New Exception("answer failed", oError)
        Assert.Equal(answers.Length, i)
    End Sub
End Module
