' Stand-in for the ADODB.Stream COM object that CreateObject("ADODB.Stream") makes: a text
' stream saved to a file in its charset, with only the members the add-in calls.
Imports System.IO
Imports System.Text

Namespace ADODB

    <System.Runtime.InteropServices.ProgId("ADODB.Stream")>
    Public Class Stream
        Private ReadOnly text As New StringBuilder

        Public Property Type As Integer = 2
        Public Property Charset As String = "Unicode"

        Public Sub Open()
            text.Clear()
        End Sub

        Public Sub WriteText(data As String, Optional options As Integer = 0)
            text.Append(data)
            If options = 1 Then text.Append(vbCrLf)
        End Sub

        ''' <summary>
        ''' Options 2 (adSaveCreateOverWrite) replaces an existing file; 1 refuses to.
        ''' </summary>
        Public Sub SaveToFile(fileName As String, Optional options As Integer = 1)
            If options <> 2 AndAlso File.Exists(fileName) Then Throw New IOException("File already exists: " & fileName)
            File.WriteAllText(fileName, text.ToString(), Encoding.GetEncoding(Charset))
        End Sub
    End Class
End Namespace
