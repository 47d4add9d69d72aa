Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Project1

' Drives the real MainForm as a person would: its controls found by name, modal dialogs and
' message boxes answered from a timer on the same message loop.
Module Ui
    Function Start() As MainForm
        Dim form As New MainForm()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Function Ctl(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Function Field(ByVal form As MainForm, ByVal name As String) As Object
        Return GetType(MainForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    Sub Click(ByVal form As Form, ByVal name As String)
        Ctl(Of Button)(form, name).PerformClick()
    End Sub

    ' Clicks the button, then fills the file dialog that it opens with path and accepts it.
    Sub ClickWithFile(ByVal form As Form, ByVal name As String, ByVal path As String)
        Dim nameBox As Func(Of Form, ComboBox) = Function(dialog) dialog.Controls.OfType(Of ComboBox)().FirstOrDefault(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
        Dim poll As Timer = WhenOpen(Function(dialog) nameBox(dialog) IsNot Nothing,
                                     Sub(dialog)
                                         nameBox(dialog).Text = path
                                         CType(dialog.AcceptButton, Button).PerformClick()
                                     End Sub)
        Click(form, name)
        ' A dialog that the click did not open is not waited for by later clicks.
        poll.Dispose()
    End Sub

    ' Clicks the button and returns the text of the message box that it shows, closing the box.
    Function ClickForMessage(ByVal form As Form, ByVal name As String, ByVal path As String) As String
        Dim message As String = Nothing
        ' Mono's message box keeps its text in this field.
        Dim text As Func(Of Form, String) = Function(box) TryCast(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(box), String)
        WhenOpen(Function(box) text(box) IsNot Nothing,
                 Sub(box)
                     message = text(box)
                     box.Close()
                 End Sub)
        ClickWithFile(form, name, path)
        Return message
    End Function

    Private Function WhenOpen(ByVal fits As Func(Of Form, Boolean), ByVal answer As Action(Of Form)) As Timer
        Dim poll As New Timer With {.Interval = 50}
        AddHandler poll.Tick, Sub()
                                  Dim open As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso TypeOf f IsNot MainForm AndAlso fits(f))
                                  If open Is Nothing Then Return
                                  poll.Dispose()
                                  answer(open)
                              End Sub
        poll.Start()
        Return poll
    End Function

    ' Lets the form's events run until done holds, for at most five seconds.
    Function RunUntil(ByVal done As Func(Of Boolean)) As Boolean
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do Until done()
            If clock.ElapsedMilliseconds > 5000 Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    ' A .kmz file in the current culture: the header, then step, offset and one raw sample a line.
    Function Kmz(ParamArray lines As Object()) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".kmz")
        File.WriteAllLines(path, {"1.0:KMZ - Messzangen-File"}.Concat(lines.Select(Function(line) line.ToString())))
        Return path
    End Function
End Module
