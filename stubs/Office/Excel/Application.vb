' Stand-in for Excel's object model (namespace Microsoft.Office.Interop.Excel): the add-in's calls
' do their work on .xlsx files through ClosedXML. This file: Application, Workbooks and
' WorksheetFunction. Nothing here is tied to a thread; GetSaveAsFilename, called off an STA thread,
' shows its dialog on an STA thread of its own.

Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' The running "Excel": the open workbooks, which one is active, the settings the add-in
    ''' switches, the status-bar text (StatusBar, read by the host window) and the pending copy.
    ''' </summary>
    Public Class Application

        ''' <summary>
        ''' Raised, while EnableEvents is True, when a workbook becomes active (Workbooks.Open, closing
        ''' the active one) and on every Workbook.Activate.
        ''' </summary>
        Public Event WorkbookActivate(Wb As Workbook)

        Friend ReadOnly Books As New List(Of Workbook)
        Private _active As Workbook

        ''' <summary>The range of the last Copy() without a destination, until CutCopyMode = False.</summary>
        Friend Clipboard As Range
        ' Range.Find keeps these from call to call, as Excel does.
        Friend FindLookIn As Integer = XlFindLookIn.xlFormulas
        Friend FindLookAt As Integer = XlLookAt.xlPart
        Friend FindOrder As Integer = XlSearchOrder.xlByRows

        Public Sub New()
        End Sub

        Public Property StatusBar As Object = False
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic

        ''' <summary>False (or 0) ends a pending copy; reads 1 (xlCopy) while one is pending.</summary>
        Public Property CutCopyMode As Object
            Get
                Return If(Clipboard Is Nothing, CObj(False), CObj(1))
            End Get
            Set(value As Object)
                If Not CBool(value) Then Clipboard = Nothing
            End Set
        End Property

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return New Workbooks(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return _active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return _active?.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Dim ws = ActiveSheet
                If ws Is Nothing Then Return Nothing
                Dim c = ws.XS.ActiveCell
                If c Is Nothing Then Return New Range(ws, 1, 1, 1, 1)
                Return New Range(ws, c.Address.RowNumber, c.Address.ColumnNumber, c.Address.RowNumber, c.Address.ColumnNumber)
            End Get
        End Property

        Public ReadOnly Property WorksheetFunction As WorksheetFunction
            Get
                Return New WorksheetFunction()
            End Get
        End Property

        Public Sub Calculate()
            For Each wb In Workbooks
                Try
                    wb.XL.RecalculateAllFormulas()
                Catch
                    ' A formula ClosedXML cannot compute is computed when read (see Range.Value).
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Computes a formula text ("5>0", "=SUM(1,2)") on the active sheet; a formula that cannot be
        ''' computed gives the #VALUE! error code, as Excel's Evaluate does.
        ''' </summary>
        Public Function Evaluate(Name As Object) As Object
            Dim text = CStr(Name).Trim()
            If text.StartsWith("=") Then text = text.Substring(1)
            Try
                Dim ws = ActiveSheet
                Return If(ws Is Nothing, XLWorkbook.EvaluateExpr(text), ws.XS.Evaluate(text))
            Catch
                Return -2146826273
            End Try
        End Function

        Public Function Intersect(Arg1 As Range, Arg2 As Range) As Range
            If Arg1.WS.XS IsNot Arg2.WS.XS Then Return Nothing
            Dim r1 = Math.Max(Arg1.R1, Arg2.R1), c1 = Math.Max(Arg1.C1, Arg2.C1)
            Dim r2 = Math.Min(Arg1.R2, Arg2.R2), c2 = Math.Min(Arg1.C2, Arg2.C2)
            If r1 > r2 OrElse c1 > c2 Then Return Nothing
            Return New Range(Arg1.WS, r1, c1, r2, c2)
        End Function

        ''' <summary>
        ''' Shows a save dialog; FileFilter is Excel's "Description,*.ext" list. Returns the chosen
        ''' path, or the Boolean False when cancelled.
        ''' </summary>
        Public Function GetSaveAsFilename(Optional InitialFilename As Object = Nothing, Optional FileFilter As Object = Nothing,
                                          Optional FilterIndex As Object = Nothing, Optional Title As Object = Nothing) As Object
            Dim result As Object = False
            Dim failure As Exception = Nothing
            Dim show =
                Sub()
                    Try
                        Using d As New SaveFileDialog()
                            d.OverwritePrompt = False
                            If InitialFilename IsNot Nothing Then
                                Dim f = CStr(InitialFilename)
                                d.FileName = Path.GetFileName(f)
                                Dim dir = Path.GetDirectoryName(f)
                                If Not String.IsNullOrEmpty(dir) AndAlso Directory.Exists(dir) Then d.InitialDirectory = dir
                            End If
                            If FileFilter IsNot Nothing Then d.Filter = String.Join("|", CStr(FileFilter).Split(","c).Select(Function(p) p.Trim()))
                            If FilterIndex IsNot Nothing Then d.FilterIndex = CInt(FilterIndex)
                            If Title IsNot Nothing Then d.Title = CStr(Title)
                            If d.ShowDialog() = DialogResult.OK Then result = d.FileName
                        End Using
                    Catch ex As Exception
                        failure = ex
                    End Try
                End Sub
            If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
                show()
            Else
                ' A dialog needs an STA thread; a job running in a Task gets one of its own.
                Dim t As New Thread(show)
                t.SetApartmentState(ApartmentState.STA)
                t.Start()
                t.Join()
            End If
            If failure IsNot Nothing Then Throw New InvalidOperationException("The save dialog could not be shown: " & failure.Message, failure)
            Return result
        End Function

        ''' <summary>Makes wb the active workbook; WorkbookActivate is raised when it changes, or always when forced (Workbook.Activate).</summary>
        Friend Sub Activate(wb As Workbook, Optional force As Boolean = False)
            If _active Is wb AndAlso Not force Then Return
            _active = wb
            If wb IsNot Nothing AndAlso EnableEvents Then RaiseEvent WorkbookActivate(wb)
        End Sub

        Friend Sub Closed(wb As Workbook)
            SyncLock Books
                Books.Remove(wb)
                If Clipboard IsNot Nothing AndAlso Clipboard.WS.WB Is wb Then Clipboard = Nothing
                If _active Is wb Then
                    _active = Nothing
                    Activate(Books.LastOrDefault())
                End If
            End SyncLock
        End Sub
    End Class

    Public Class Workbooks
        Implements IEnumerable(Of Workbook)

        Private ReadOnly App As Application

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        ''' <summary>Opens an .xlsx/.xlsm file (or returns it when already open) and makes it active.</summary>
        Public Function Open(Filename As String) As Workbook
            Dim full = Path.GetFullPath(Filename)
            Dim wb As Workbook
            SyncLock App.Books
                wb = App.Books.FirstOrDefault(Function(b) String.Equals(b.FullName, full, StringComparison.OrdinalIgnoreCase))
                If wb Is Nothing Then
                    wb = New Workbook(App, full)
                    App.Books.Add(wb)
                End If
            End SyncLock
            App.Activate(wb)
            Return wb
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                Dim list = Items()
                If TypeOf Index Is String Then
                    Dim hit = list.FirstOrDefault(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If hit Is Nothing Then Throw Fail("Subscript out of range")
                    Return hit
                End If
                Dim i = CInt(Index)
                If i < 1 OrElse i > list.Count Then Throw Fail("Subscript out of range")
                Return list(i - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items().Count
            End Get
        End Property

        Private Function Items() As List(Of Workbook)
            SyncLock App.Books
                Return App.Books.ToList()
            End SyncLock
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Workbook) Implements IEnumerable(Of Workbook).GetEnumerator
            Return Items().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' MATCH, COUNTIF and VLOOKUP over ranges. As in Excel, a lookup that finds nothing throws.
    ''' Match and VLookup do the exact lookup (match type 0, range_lookup False) only.
    ''' </summary>
    Public Class WorksheetFunction

        Friend Sub New()
        End Sub

        ''' <summary>The 1-based position of Arg1 in the row or column Arg2.</summary>
        Public Function Match(Arg1 As Object, Arg2 As Range, Optional Arg3 As Object = Nothing) As Double
            Dim pos = FirstMatch(Arg1, Arg2)
            If pos < 0 Then Throw Fail("Unable to get the Match property of the WorksheetFunction class")
            Return pos + 1
        End Function

        ''' <summary>The value in column Arg3 of the first row of Arg2 whose first cell equals Arg1.</summary>
        Public Function VLookup(Arg1 As Object, Arg2 As Range, Arg3 As Object, Optional Arg4 As Object = Nothing) As Object
            Dim pos = FirstMatch(Arg1, New Range(Arg2.WS, Arg2.R1, Arg2.C1, Arg2.R2, Arg2.C1))
            If pos < 0 Then Throw Fail("Unable to get the VLookup property of the WorksheetFunction class")
            Dim c = Peek(Arg2.WS.XS, Arg2.R1 + pos, Arg2.C1 + CInt(Arg3) - 1)
            Return If(c Is Nothing, Nothing, CellValue(c))
        End Function

        ''' <summary>
        ''' Counts the cells meeting Arg2: a value (text compared without case, with * and ?), or one
        ''' led by =, &lt;&gt;, &lt;, &gt;, &lt;= or &gt;= ("&lt;&gt;" alone counts non-empty cells).
        ''' </summary>
        Public Function CountIf(Arg1 As Range, Arg2 As Object) As Double
            Dim crit = If(Arg2 Is Nothing, "", Convert.ToString(Arg2, Globalization.CultureInfo.InvariantCulture))
            Dim op = "="
            For Each o In {"<>", "<=", ">=", "=", "<", ">"}
                If crit.StartsWith(o) Then op = o : crit = crit.Substring(o.Length) : Exit For
            Next
            Dim num As Double, isNum = Double.TryParse(crit, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, num)
            Dim rx = Wildcard(crit, True)
            Dim total = CDbl(Arg1.NR) * Arg1.NC
            Dim used = 0.0, hits = 0.0
            For Each c In Arg1.R.CellsUsed()
                Dim v = CellValue(c)
                If v Is Nothing Then Continue For
                used += 1
                Dim cmp As Integer? = Nothing
                If isNum Then
                    ' Numeric criteria also meet text that reads as the same number.
                    Dim d As Double
                    If TryNumber(v, d) OrElse (TypeOf v Is String AndAlso Double.TryParse(CStr(v), d)) Then cmp = d.CompareTo(num)
                ElseIf op <> "=" AndAlso op <> "<>" AndAlso TypeOf v Is String Then
                    cmp = String.Compare(CStr(v), crit, StringComparison.OrdinalIgnoreCase)
                End If
                Dim ok As Boolean
                Select Case op
                    Case "=" : ok = If(isNum, cmp = 0, crit <> "" AndAlso rx.IsMatch(Text(v)))
                    Case "<>" : ok = If(isNum, cmp <> 0 OrElse Not cmp.HasValue, crit = "" OrElse Not rx.IsMatch(Text(v)))
                    Case "<" : ok = cmp < 0
                    Case "<=" : ok = cmp <= 0
                    Case ">" : ok = cmp > 0
                    Case ">=" : ok = cmp >= 0
                End Select
                If ok Then hits += 1
            Next
            ' Empty cells meet "" and "=", and meet "<>x" for any x other than "".
            If (op = "=" AndAlso crit = "") OrElse (op = "<>" AndAlso crit <> "") Then hits += total - used
            Return hits
        End Function

        ''' <summary>The 0-based position of the first cell of a row or column equal to value, or -1.</summary>
        Private Shared Function FirstMatch(value As Object, rg As Range) As Integer
            Dim byRow = rg.NR = 1 AndAlso rg.NC > 1
            Dim rx = If(TypeOf value Is String, Wildcard(CStr(value), True), Nothing)
            Dim best = -1
            For Each c In rg.R.CellsUsed()
                Dim v = CellValue(c)
                Dim same As Boolean
                Dim a, b As Double
                If v Is Nothing Then
                    same = False
                ElseIf rx IsNot Nothing Then
                    same = TypeOf v Is String AndAlso rx.IsMatch(CStr(v))
                ElseIf TypeOf value Is Boolean OrElse TypeOf v Is Boolean Then
                    same = TypeOf value Is Boolean AndAlso TypeOf v Is Boolean AndAlso CBool(value) = CBool(v)
                Else
                    same = TryNumber(value, a) AndAlso Not TypeOf v Is String AndAlso TryNumber(v, b) AndAlso a = b
                End If
                If Not same Then Continue For
                Dim p = If(byRow, c.Address.ColumnNumber - rg.C1, (c.Address.RowNumber - rg.R1) * rg.NC + c.Address.ColumnNumber - rg.C1)
                If best < 0 OrElse p < best Then best = p
            Next
            Return best
        End Function

        Private Shared Function TryNumber(v As Object, ByRef d As Double) As Boolean
            If TypeOf v Is Date Then d = CDate(v).ToOADate() : Return True
            If TypeOf v Is String OrElse TypeOf v Is Boolean OrElse v Is Nothing Then Return False
            Try
                d = Convert.ToDouble(v)
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

End Namespace
