Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs the program's forms in the test: modal dialogs are inspected and closed from a timer.</summary>
Friend Module FormsHelper

    ''' <summary>Runs action, which opens a modal form of type T; inspect sees it open, then it is closed.</summary>
    Sub WithDialog(Of T As Form)(action As Action, inspect As Action(Of T))
        Dim seen As Boolean = False
        Dim failure As Exception = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim dlg As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible AndAlso f.Modal)
                If dlg Is Nothing Then Return
                timer.Stop()
                seen = True
                Try
                    inspect(dlg)
                Catch ex As Exception
                    failure = ex
                End Try
                dlg.Close()
            End Sub
        timer.Start()
        action()
        timer.Stop()
        timer.Dispose()
        If failure IsNot Nothing Then Throw failure
        Assert.True(seen, "no " & GetType(T).Name & " was shown")
    End Sub

    ''' <summary>The program's main window, shown and loaded.</summary>
    Function ShowMain() As FluXX.Form1
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Dim f As New FluXX.Form1
        f.Show()
        Application.DoEvents()
        Return f
    End Function
End Module
