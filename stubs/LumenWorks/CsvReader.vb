' Stand-in for LumenWorks.Framework.IO.Csv.CsvReader, written from the callers in Form1 and
' DelDupeForm: only the members they call. FieldCount comes from the first record and stays fixed,
' short rows are padded with "" (MissingFieldAction.ReplaceByEmpty), quoted fields may hold commas
' and doubled quotes, and without SupportsMultiline no field spans a line break.
Imports System.IO
Imports System.Text

Namespace LumenWorks.Framework.IO.Csv

    Public Enum MissingFieldAction
        ParseError
        ReplaceByEmpty
    End Enum

    Public Class CsvReader
        Implements IDisposable

        Private ReadOnly reader As TextReader
        Private ReadOnly hasHeaders As Boolean
        Private fields As New List(Of String)
        Private nFieldCount As Integer = -1

        Public MissingFieldAction As MissingFieldAction = MissingFieldAction.ParseError
        Public SupportsMultiline As Boolean = True

        Public Sub New(ByVal reader As TextReader, ByVal hasHeaders As Boolean)
            Me.reader = reader
            Me.hasHeaders = hasHeaders
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return nFieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal field As Integer) As String
            Get
                If field < 0 OrElse nFieldCount <= field Then Throw New ArgumentOutOfRangeException("field")
                If field < fields.Count Then Return fields(field)
                If MissingFieldAction = MissingFieldAction.ReplaceByEmpty Then Return ""
                Throw New InvalidDataException(String.Format("Field {0} is missing from the record.", field))
            End Get
        End Property

        Public Function ReadNextRecord() As Boolean
            If Not ParseRecord() Then Return False
            If nFieldCount < 0 Then
                nFieldCount = fields.Count
                If hasHeaders Then Return ParseRecord()
            End If
            Return True
        End Function

        ' Splits the next line into fields; a quoted field goes on over line breaks only with
        ' SupportsMultiline.
        Private Function ParseRecord() As Boolean
            Dim line As String = reader.ReadLine()
            If line Is Nothing Then Return False
            fields = New List(Of String)
            Dim sb As New StringBuilder
            Dim inQuotes As Boolean = False
            Dim i As Integer = 0
            Do
                If i >= line.Length Then
                    If inQuotes AndAlso SupportsMultiline Then
                        Dim nextLine As String = reader.ReadLine()
                        If nextLine IsNot Nothing Then
                            sb.Append(vbLf)
                            line = nextLine
                            i = 0
                            Continue Do
                        End If
                    End If
                    fields.Add(sb.ToString())
                    Return True
                End If
                Dim c As Char = line(i)
                If inQuotes Then
                    If c = """"c Then
                        If i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                            sb.Append(""""c)
                            i += 1
                        Else
                            inQuotes = False
                        End If
                    Else
                        sb.Append(c)
                    End If
                ElseIf c = """"c AndAlso sb.Length = 0 Then
                    inQuotes = True
                ElseIf c = ","c Then
                    fields.Add(sb.ToString())
                    sb.Clear()
                Else
                    sb.Append(c)
                End If
                i += 1
            Loop
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            reader.Dispose()
        End Sub
    End Class
End Namespace
