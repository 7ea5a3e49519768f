Imports System.Reflection

' The forms share one message loop, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Clicks the buttons of the real form and answers the modal windows that the click opens.
''' </summary>
Module FormDriver

    ''' <summary>
    ''' Clicks the button. While its code runs, each message box it opens is closed and its text
    ''' returned; any other dialog is accepted with its OK button.
    ''' </summary>
    Function Click(ByVal button As Button) As List(Of String)
        Dim messages As New List(Of String)
        Dim owner As Form = button.FindForm()
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If form Is owner OrElse Not form.Visible Then Continue For
                        ' Mono's message box keeps its text in this field.
                        Dim text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If text Is Nothing Then
                            CType(form.AcceptButton, Button).PerformClick()
                        Else
                            messages.Add(text.GetValue(form))
                            form.Close()
                        End If
                    Next
                End Sub
            timer.Start()
            button.PerformClick()
        End Using
        Return messages
    End Function

    ''' <summary>A new empty folder under the system's temporary folder.</summary>
    Function NewFolder() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Directory.CreateDirectory(path)
        Return path
    End Function

End Module
