''' <summary>
''' Plays the user: each step acts on the next window that opens (the main form, a file or
''' folder dialog, a message box) while the code under test waits in its message loop.
''' </summary>
Friend Module UI
    Private ReadOnly steps As New Queue(Of Action(Of Form))
    Private lastForm As Form, lastStep As Date
    Private WithEvents pump As Timer

    ''' <summary>Queues the steps; call on the thread that then runs the form or dialog.</summary>
    Sub Expect(ParamArray actions() As Action(Of Form))
        For Each a In actions
            steps.Enqueue(a)
        Next
        lastForm = Nothing
        lastStep = Date.Now
        If pump Is Nothing Then pump = New Timer With {.Interval = 200}
        pump.Start()
    End Sub

    ''' <summary>Drops the steps no window took, so that they do not act on the next test's windows.</summary>
    Sub Reset()
        steps.Clear()
    End Sub

    Private Sub pump_Tick(sender As Object, e As EventArgs) Handles pump.Tick
        If steps.Count = 0 Then pump.Stop() : Return
        If Application.OpenForms.Count = 0 Then Return
        Dim top = Application.OpenForms(Application.OpenForms.Count - 1)
        If top Is lastForm AndAlso top.Visible AndAlso Date.Now > lastStep.AddSeconds(10) Then
            ' No window came for the next step: closing this one lets the test go on and fail.
            top.Close()
        End If
        If top Is lastForm OrElse Not top.Visible Then Return
        lastForm = top
        ' A tick inside a step (a dialog that closes pumps messages) would act on a window too soon.
        pump.Stop()
        Try
            ' Mono's file dialog makes thumbnails of the folder's images on a thread that waits for
            ' this one, and closing the dialog before they are done deadlocks; so they get time.
            Dim settled = Date.Now.AddMilliseconds(If(top.GetType().Name = "DialogForm", 300, 0))
            Do While Date.Now < settled
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            steps.Dequeue()(top)
        Finally
            lastStep = Date.Now
            pump.Start()
        End Try
    End Sub

    ''' <summary>Types a path into an Open or Save dialog and confirms it.</summary>
    Function ChooseFile(path As String) As Action(Of Form)
        Return Sub(f)
                   FileNameBox(f).Text = path
                   CType(FindControl(f, GetType(Button), If(f.Text = "Open", "Open", "Save")), Button).PerformClick()
               End Sub
    End Function

    ''' <summary>The file name box of a file dialog (it may hold a name the code left there).</summary>
    Private Function FileNameBox(parent As Control) As ComboBox
        For Each c As Control In parent.Controls
            If c.GetType() Is GetType(ComboBox) AndAlso CType(c, ComboBox).DropDownStyle <> ComboBoxStyle.DropDownList Then Return c
            Dim inner = FileNameBox(c)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>Clicks the button of that text (Yes, No, OK, Cancel).</summary>
    Function Press(text As String) As Action(Of Form)
        Return Sub(f) CType(FindControl(f, GetType(Button), text), Button).PerformClick()
    End Function

    ''' <summary>The text of a message box (Mono's MessageBox form keeps it in a private field).</summary>
    Function MessageText(f As Form) As String
        Return CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
    End Function

    ''' <summary>The mouse leaves the control.</summary>
    Sub MouseLeave(c As Control)
        GetType(Control).GetMethod("OnMouseLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    Function FindControl(parent As Control, type As Type, text As String) As Control
        For Each c As Control In parent.Controls
            If c.GetType() Is type AndAlso c.Text = text Then Return c
            Dim inner = FindControl(c, type, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function
End Module
