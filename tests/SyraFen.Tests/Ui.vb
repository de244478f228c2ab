Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' One UI thread (STA, with its message loop) for every window test, under the Xvfb display.
''' Work is handed to it through Run; WaitFor polls a condition there while the loop keeps going.
''' </summary>
Public Module Ui

    Private ReadOnly _host As New Lazy(Of Control)(
        Function()
            Dim ready As New ManualResetEventSlim()
            Dim host As Control = Nothing
            Dim t As New Thread(
                Sub()
                    host = New Control()
                    host.CreateControl()
                    Dim unused = host.Handle
                    ready.Set()
                    Application.Run()
                End Sub) With {.IsBackground = True}
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            ready.Wait()
            Return host
        End Function)

    Public Function Run(Of T)(work As Func(Of T)) As T
        Return CType(_host.Value.Invoke(work), T)
    End Function

    Public Sub Run(work As Action)
        _host.Value.Invoke(work)
    End Sub

    ''' <summary>Checks the condition on the UI thread every 100 ms, up to the given seconds.</summary>
    Public Async Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Task(Of Boolean)
        Return Await StandIn.WaitUntil(Function() Run(condition), seconds)
    End Function

    ''' <summary>Calls a private method of an object on the UI thread.</summary>
    Public Function [Call](owner As Object, name As String, ParamArray args As Object()) As Object
        Return Run(Function() owner.GetType().GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(owner, args))
    End Function

    ''' <summary>The open window of a type, once it is there.</summary>
    Public Async Function WaitForForm(Of T As Form)(seconds As Integer) As Task(Of T)
        Dim found As T = Nothing
        Await WaitFor(Function()
                          found = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                          Return found IsNot Nothing
                      End Function, seconds)
        Return found
    End Function

    ''' <summary>Answers the message box the program is showing.</summary>
    Public Async Function AnswerMessageBoxAsync(answer As DialogResult) As Task
        Dim box As Form = Nothing
        Assert.True(Await WaitFor(Function()
                                         box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name.Contains("MessageBox"))
                                         Return box IsNot Nothing
                                     End Function, 20), "no question was shown")
        box.BeginInvoke(New Action(Sub() Find(Of Button)(box).First(Function(b) b.Text = answer.ToString()).PerformClick())) ' Mono's message box names its buttons in English.
    End Function

    ''' <summary>The controls of a type inside a control, at any depth.</summary>
    Public Function Find(Of T As Control)(root As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In root.Controls
            If TypeOf c Is T Then found.Add(CType(c, T))
            found.AddRange(Find(Of T)(c))
        Next
        Return found
    End Function

    ''' <summary>A private field of an object (the window's parts are private fields).</summary>
    Public Function Field(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetField(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(owner), T)
    End Function

End Module
