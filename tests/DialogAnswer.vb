Imports System.Windows.Forms

''' <summary>
''' Answers the message boxes that a test's call opens: a timer on the test's thread ticks inside the
''' dialog's modal loop, records each dialog's title and clicks the wanted button.
''' </summary>
Friend Class DialogAnswer
    Implements IDisposable

    Public ReadOnly Titles As New List(Of String)
    Private ReadOnly timer As New Timer With {.Interval = 100}

    Public Sub New(buttonText As String)
        AddHandler timer.Tick, Sub()
                                   ' Closing a form while Application.OpenForms is enumerated throws.
                                   For Each dialog In Application.OpenForms.Cast(Of Form).ToList
                                       Titles.Add(dialog.Text)
                                       dialog.Controls.OfType(Of Button).First(Function(b) b.Text = buttonText).PerformClick()
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
