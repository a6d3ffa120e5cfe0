Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers every message box that an action shows, as its user would, and tells what each showed as
''' "caption: text" (the text is read from Mono's message box form).
''' </summary>
Public Module Dialogs

    Public Function Answering(answer As DialogResult, action As Action) As List(Of String)
        Dim shown As New List(Of String)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If form.DialogResult = DialogResult.None Then
                        Dim text As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        shown.Add(form.Text & ": " & text?.GetValue(form))
                        form.DialogResult = answer
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return shown
    End Function

End Module
