Imports System.Threading

''' <summary>
''' Handles the forms that the code under test opens while an action runs: a watcher thread finds
''' each newly opened form (message boxes included) and runs the test's handler on it, on the
''' form's own thread, so that no modal dialog blocks the run.
''' </summary>
Public NotInheritable Class Dialogs

    Public Shared Sub Handle(ByVal action As Action, ByVal handler As Action(Of Form))
        Dim known As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        Dim running As Boolean = True
        Dim failure As Exception = Nothing
        Dim watcher As New Thread(
            Sub()
                Dim deadline As Date = Now.AddSeconds(60)
                While Volatile.Read(running) AndAlso Now < deadline
                    Thread.Sleep(200)
                    Dim forms As Form() = Nothing
                    Try
                        forms = Application.OpenForms.Cast(Of Form)().ToArray()
                    Catch ex As InvalidOperationException
                        Continue While
                    End Try
                    For Each f As Form In forms
                        If known.Contains(f) OrElse Not f.Visible Then Continue For
                        known.Add(f)
                        f.BeginInvoke(New Action(Sub()
                                                     Try
                                                         handler(f)
                                                     Catch ex As Exception
                                                         failure = ex
                                                         f.Close()
                                                     End Try
                                                 End Sub))
                    Next
                End While
            End Sub) With {.IsBackground = True}
        watcher.Start()
        Try
            action()
        Finally
            Volatile.Write(running, False)
            watcher.Join()
        End Try
        If failure IsNot Nothing Then Throw New AssertionException("handler failed: " & failure.ToString)
    End Sub

    ''' <summary>The texts of the message boxes that the action shows, each closed at once.</summary>
    Public Shared Function Messages(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Handle(action, Sub(f)
                           texts.Add(String.Join(" ", AllText(f)))
                           f.Close()
                       End Sub)
        Return texts
    End Function

    ''' <summary>The texts of a form and its controls; a message box keeps its text in a field.</summary>
    Public Shared Function AllText(ByVal c As Control) As IEnumerable(Of String)
        Dim field = c.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim message As String = If(field Is Nothing, "", CStr(field.GetValue(c)))
        Return {c.Text, message}.Concat(c.Controls.Cast(Of Control)().SelectMany(Function(x) AllText(x)))
    End Function

End Class
