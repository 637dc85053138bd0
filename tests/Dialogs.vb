Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Answers the add-in's modal dialogs the way a user would, in the order a test queued them, from
''' a background thread; what each dialog said is kept in Seen. A dialog no test expected is
''' cancelled after a few seconds and noted as unexpected.
''' </summary>
Public NotInheritable Class Dialogs
    Private Shared ReadOnly answers As New ConcurrentQueue(Of Action(Of Form))
    Private Shared ReadOnly handled As New HashSet(Of Form)
    Public Shared ReadOnly Seen As New ConcurrentQueue(Of String)

    Shared Sub New()
        Dim watcher As New Thread(AddressOf Watch) With {.IsBackground = True}
        watcher.Start()
    End Sub

    Public Shared Sub Answer(ParamArray steps() As Action(Of Form))
        Dim ignored As String = Nothing
        Do While Seen.TryDequeue(ignored)
        Loop
        Dim unused As Action(Of Form) = Nothing
        Do While answers.TryDequeue(unused)
        Loop
        For Each s In steps
            answers.Enqueue(s)
        Next
    End Sub

    ''' <summary>The texts of the dialogs answered since the last Answer call.</summary>
    Public Shared Function Said() As String
        Return String.Join(vbLf, Seen)
    End Function

    Public Shared Function Pending() As Integer
        Return answers.Count
    End Function

    ''' <summary>Presses the button whose caption (without its access key) is text.</summary>
    Public Shared Function Click(text As String) As Action(Of Form)
        Return Sub(f) Find(Of Button)(f, Function(b) b.Text.Replace("&", "") = text).PerformClick()
    End Function

    ''' <summary>Types a file name into an open or save dialog and confirms it.</summary>
    Public Shared Function ChooseFile(fileName As String) As Action(Of Form)
        Return Sub(f)
                   Dim owner = f.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
                   Dim field = Function(n As String) GetType(FileDialog).GetField(n, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner)
                   CType(field("fileNameComboBox"), ComboBox).Text = fileName
                   CType(field("openSaveButton"), Button).PerformClick()
               End Sub
    End Function

    Public Shared Function Find(Of T As Control)(parent As Control, match As Func(Of T, Boolean)) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso match(CType(c, T)) Then Return CType(c, T)
            Dim inner = Find(c, match)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Private Shared Sub Watch()
        Dim waited As New Dictionary(Of Form, Integer)
        Do
            Thread.Sleep(100)
            Dim open As New List(Of Form)
            Try
                For Each f As Form In Application.OpenForms
                    If f.Modal AndAlso f.Visible AndAlso Not handled.Contains(f) Then open.Add(f)
                Next
            Catch
                Continue Do
            End Try
            For Each f In open
                Dim text = f.Text
                Dim message = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                If message IsNot Nothing Then text &= ": " & CStr(message.GetValue(f))
                Dim answer As Action(Of Form) = Nothing
                If answers.TryDequeue(answer) Then
                    handled.Add(f)
                    Seen.Enqueue(text)
                    f.BeginInvoke(Sub() answer(f))
                Else
                    waited(f) = If(waited.ContainsKey(f), waited(f), 0) + 1
                    If waited(f) > 50 Then
                        handled.Add(f)
                        Seen.Enqueue("unexpected " & text)
                        f.BeginInvoke(Sub() f.Close())
                    End If
                End If
            Next
        Loop
    End Sub
End Class
