Imports System.Reflection
Imports System.Windows.Forms
Imports Timer = System.Windows.Forms.Timer

''' <summary>
''' Reaches the forms' private members as the program's own code uses them, and answers the modal
''' dialogs (message boxes, file and folder dialogs) that a click opens.
''' </summary>
Module Helpers
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>Calls a method by its argument types, or by name where it has no overload (ByRef
    ''' parameters); ByRef results come back in args.</summary>
    Function CallPrivate(ByVal o As Object, ByVal name As String, ParamArray args As Object()) As Object
        Dim types As Type() = args.Select(Function(a) a.GetType()).ToArray()
        Dim m As MethodInfo = If(o.GetType().GetMethod(name, Flags, Nothing, types, Nothing), o.GetType().GetMethod(name, Flags))
        Return m.Invoke(o, args)
    End Function

    Function GetMember(ByVal o As Object, ByVal name As String) As Object
        Dim f As FieldInfo = o.GetType().GetField(name, Flags)
        If f IsNot Nothing Then Return f.GetValue(o)
        Return o.GetType().GetProperty(name, Flags).GetValue(o, Nothing)
    End Function

    Sub SetMember(ByVal o As Object, ByVal name As String, ByVal value As Object)
        Dim f As FieldInfo = o.GetType().GetField(name, Flags)
        If f IsNot Nothing Then f.SetValue(o, value) Else o.GetType().GetProperty(name, Flags).SetValue(o, value, Nothing)
    End Sub

    Function Ctl(Of T)(ByVal form As Form, ByVal name As String) As T
        Return CType(GetMember(form, name), T)
    End Function

    ''' <summary>A new folder under the temp folder for one test's files.</summary>
    Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "kgtest-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Writes a CSV list in Shift_JIS, as the programs read it.</summary>
    Function WriteList(ByVal folder As String, ByVal name As String, ParamArray lines As String()) As String
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllLines(file, lines, Encoding.GetEncoding("Shift_JIS"))
        Return file
    End Function

    ''' <summary>Drops files on the form's file list, as a drag from a file manager does.</summary>
    Function Drop(ByVal form As Form, ByVal ParamArray files As String()) As ListBox
        Dim list As ListBox = Ctl(Of ListBox)(form, "listBoxFiles")
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        CallPrivate(form, "listBox_DragDrop", list, form, e)
        Return list
    End Function

    ''' <summary>The program folder (the build output), where the template databases lie.</summary>
    Function ProgramFolder() As String
        Return Path.GetDirectoryName(GetType(Helpers).Assembly.Location)
    End Function
End Module

''' <summary>
''' Answers the modal dialogs that the code under test opens, in order, from a timer on the same
''' thread: each answer gets the dialog's form and acts on it.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Private ReadOnly answers As New Queue(Of Action(Of Form))
    Private ReadOnly timer As New Timer With {.Interval = 200}
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ByVal ParamArray actions As Action(Of Form)())
        For Each a As Action(Of Form) In actions
            answers.Enqueue(a)
        Next
        AddHandler timer.Tick, AddressOf Tick
        timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' The newest modal dialog is the one waiting for an answer.
        Dim f As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(o) o.Modal AndAlso o.Visible)
        If f IsNot Nothing AndAlso answers.Count > 0 Then
            Seen.Add(f.Text & ": " & String.Join(" | ", AllControls(f).Select(Function(c) c.GetType().Name & "=" & c.Text)))
            answers.Dequeue()(f)
        End If
    End Sub

    Public Shared Function AllControls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

Module Answers
    ''' <summary>Clicks the dialog's button that shows this text (message boxes, file dialogs).</summary>
    Function Press(ByVal text As String) As Action(Of Form)
        ' Clicked after the timer's tick returns, so a dialog that the click opens is answered too.
        Return Sub(f)
                   Dim button As Button = DialogAnswerer.AllControls(f).OfType(Of Button)().First(Function(b) b.Text = text)
                   f.BeginInvoke(New MethodInvoker(AddressOf button.PerformClick))
               End Sub
    End Function

    ''' <summary>Types text into the dialog's first text box, then clicks the button.</summary>
    Function Type(ByVal text As String, ByVal button As String) As Action(Of Form)
        Return Sub(f)
                   DialogAnswerer.AllControls(f).OfType(Of TextBox)().First().Text = text
                   Press(button)(f)
               End Sub
    End Function

    ''' <summary>Types a full path into Mono's save dialog and saves.</summary>
    Function SaveAs(ByVal file As String) As Action(Of Form)
        Return Sub(f)
                   DialogAnswerer.AllControls(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = file
                   Press("Save")(f)
               End Sub
    End Function

    ''' <summary>Rows of a query on a work database, each as its column texts.</summary>
    Function Query(ByVal db As String, ByVal sql As String) As List(Of String())
        Dim rows As New List(Of String())
        Using co As New System.Data.SQLite.SQLiteConnection("Data Source=" & db)
            co.Open()
            Using cm As System.Data.SQLite.SQLiteCommand = co.CreateCommand()
                cm.CommandText = sql
                Using dr As System.Data.SQLite.SQLiteDataReader = cm.ExecuteReader()
                    While dr.Read()
                        rows.Add(Enumerable.Range(0, dr.FieldCount).Select(Function(i) If(TypeOf dr(i) Is Byte(), Encoding.UTF8.GetString(CType(dr(i), Byte())), dr(i).ToString())).ToArray())
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function
End Module
