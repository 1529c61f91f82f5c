Imports System.Reflection

''' <summary>
''' Answers the message boxes and dialogs that the code under test opens: a timer on the UI thread
''' finds the open MessageBox form, records "title: text" and clicks the wanted button (or its only one); any other
''' modal form is handed to OnDialog.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Friend ReadOnly Texts As New List(Of String)
    Friend Answer As String = "OK"
    Friend OnDialog As Action(Of Form) = Sub(f) f.Close()
    Private WithEvents _timer As New Timer With {.Interval = 50}

    Friend Sub New()
        _timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs) Handles _timer.Tick
        _timer.Stop()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                Texts.Add(f.Text & ": " & CStr(Field(f, "msgbox_text")))
                Dim buttons = CType(Field(f, "buttons"), Button()).Where(Function(b) b IsNot Nothing)
                Dim wanted = If(buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = Answer), buttons.First())
                wanted.PerformClick()
            ElseIf f.Modal AndAlso OnDialog IsNot Nothing Then
                OnDialog(f)
            End If
        Next
        _timer.Start()
    End Sub

    Private Shared Function Field(o As Object, name As String) As Object
        Return o.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
    End Function

    Friend Function AllText() As String
        Return String.Join(vbLf, Texts)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class

''' <summary>Runs each test's windows on one long-lived thread, as a host's UI thread would.</summary>
Friend Module UI
    Private ReadOnly _work As New Concurrent.BlockingCollection(Of Action)

    Sub New()
        Dim t As New Threading.Thread(Sub()
                                          For Each a In _work.GetConsumingEnumerable()
                                              a()
                                          Next
                                      End Sub) With {.IsBackground = True}
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
    End Sub

    Friend Sub Run(action As Action)
        Dim failure As Exception = Nothing
        Using done As New Threading.ManualResetEventSlim()
            _work.Add(Sub()
                          Try
                              action()
                          Catch ex As Exception
                              failure = ex
                          End Try
                          done.Set()
                      End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub
End Module
