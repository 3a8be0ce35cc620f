Imports System.Reflection

' Mono's WinForms keeps one UI state per process: the dialog tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives forms under Xvfb: finds a form's controls by name and answers the message boxes that an action opens.
''' </summary>
Friend Module Ui

    Friend Function Find(Of T As Control)(form As Control, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Runs the action; each message box it opens is answered with the given result. Returns the boxes' texts.
    ''' </summary>
    Friend Function AnswerMessageBoxes(action As Action, answer As DialogResult) As List(Of String)
        Dim texts As New List(Of String)
        Dim answered As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox")).ToList()
                        If answered.Add(box) Then
                            Dim field = box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                            texts.Add(If(field Is Nothing, box.Text, CStr(field.GetValue(box))))
                            box.DialogResult = answer
                        End If
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function

    ''' <summary>
    ''' Pumps the message loop until the condition holds (or the time is up) and returns the condition.
    ''' </summary>
    Friend Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.UtcNow < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

End Module
