' A call of the library made as the POS makes it, on an STA thread, while a WinForms timer on that
' thread plays the user: each step waits for its screen in Application.OpenForms and acts on it,
' and every message box is read and closed as it comes.
Public Class PosSession
    Public ReadOnly Messages As New List(Of String)
    ReadOnly steps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))
    Dim acting As Boolean, failed As Exception

    Public Function Expect(screen As String, act As Action(Of Form)) As PosSession
        steps.Enqueue(New KeyValuePair(Of String, Action(Of Form))(screen, act))
        Return Me
    End Function

    Public Function Run(method As Func(Of mpesaIntegrationClass, String)) As String
        Dim result As String = Nothing
        Dim pos As New Threading.Thread(
            Sub()
                Using timer As New Timer With {.Interval = 250}
                    AddHandler timer.Tick, AddressOf Play
                    timer.Start()
                    result = method(New mpesaIntegrationClass)
                End Using
            End Sub)
        pos.SetApartmentState(Threading.ApartmentState.STA)
        pos.Start()
        Dim returned = pos.Join(TimeSpan.FromSeconds(60))
        If failed IsNot Nothing Then Throw New Exception("a step failed", failed)
        Assert.True(returned, "the call did not return")
        Assert.True(steps.Count = 0, result & String.Join(" | ", Messages))
        Return result
    End Function

    Private Sub Play(sender As Object, e As EventArgs)
        Dim open = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
        Dim box = open.FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
        If box IsNot Nothing Then
            Messages.Add(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
            box.Close()
        ElseIf Not acting AndAlso steps.Count > 0 AndAlso open.Any(Function(f) f.Name = steps.Peek().Key) Then
            ' Posted, not called, so that a message box it opens is closed by the next tick. What it
            ' throws, as a click's handler that fails, fails the call.
            Dim [step] = steps.Dequeue()
            Dim screen = open.Last(Function(f) f.Name = [step].Key)
            acting = True
            screen.BeginInvoke(New Action(Sub()
                                              Try
                                                  [step].Value.Invoke(screen)
                                              Catch ex As Exception
                                                  failed = ex
                                              End Try
                                              acting = False
                                          End Sub))
        End If
    End Sub

    Public Shared Function Field(screen As Form, name As String) As Control
        Return screen.Controls.Find(name, True).Single()
    End Function

    Public Shared Sub Fill(screen As Form, ParamArray nameThenText As String())
        For i = 0 To nameThenText.Length - 1 Step 2
            Field(screen, nameThenText(i)).Text = nameThenText(i + 1)
        Next
    End Sub

    Public Shared Sub Click(screen As Form, name As String)
        CType(Field(screen, name), Button).PerformClick()
    End Sub

    ' A key pressed in a field, as the screen's KeyDown handlers receive it.
    Public Shared Sub Press(screen As Form, name As String, key As Keys)
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Field(screen, name), {New KeyEventArgs(key)})
    End Sub
End Class
