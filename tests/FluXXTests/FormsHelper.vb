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

''' <summary>What a user does with the framework's own dialogs and controls.</summary>
Friend Module UserActions
    Friend Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    ''' <summary>Runs action under the named culture, as on a machine set to it.</summary>
    Sub UnderCulture(name As String, action As Action)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(name)
        Try
            action()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>The message of a message box.</summary>
    Function MessageText(box As Form) As String
        Return CStr(box.GetType.GetField("msgbox_text", Hidden).GetValue(box))
    End Function

    ''' <summary>Types a file name into an open file dialog and presses its Save/Open button.</summary>
    Sub AcceptFile(dialog As FileDialog, file As String)
        CType(GetType(FileDialog).GetField("fileNameComboBox", Hidden).GetValue(dialog), ComboBox).Text = file
        CType(GetType(FileDialog).GetField("openSaveButton", Hidden).GetValue(dialog), Button).PerformClick()
    End Sub

    ''' <summary>Presses OK in an open folder dialog.</summary>
    Sub AcceptFolder(dialog As FolderBrowserDialog)
        CType(GetType(FolderBrowserDialog).GetField("okButton", Hidden).GetValue(dialog), Button).PerformClick()
    End Sub

    ''' <summary>Raises a control's event as the user's action does (OnDragDrop, OnLostFocus, OnMouseDown).</summary>
    Sub Raise(c As Control, method As String, e As EventArgs)
        GetType(Control).GetMethod(method, Hidden).Invoke(c, {e})
    End Sub
End Module

Friend Module MessageBoxes
    ''' <summary>Presses the button with this text in an open message box.</summary>
    Sub Answer(box As Form, button As String)
        CType(box.GetType.GetField("buttons", Hidden).GetValue(box), Button()).
            First(Function(b) b IsNot Nothing AndAlso b.Text.Replace("&", "") = button).PerformClick()
    End Sub
End Module
