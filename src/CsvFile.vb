' Writes and reads separated-value text one row at a time, and both directions share a separator
' and a buffer of column strings. CsvOutputFile collects fields through AddColumn and writes them
' as one line with OutputRow, which empties the buffer. CsvInputFile.Read replaces the buffer with
' the fields of the next line, and ColumnCount and Column read from it until the next Read.
Imports System
Imports System.IO
Imports System.Text
Imports System.Collections

Public MustInherit Class CsvFile

    ''' <summary>
    ''' Read compares it with one character at a time, so only a single-character separator can
    ''' split input fields.
    ''' </summary>
    Protected _Separator As String = ","

    ''' <summary>
    ''' The current row: pending output fields, or the fields parsed by the last Read.
    ''' </summary>
    Protected columns As New ArrayList()

    Public Property Separator() As String
        Get
            Return Me._Separator
        End Get
        Set(ByVal value As String)
            Me._Separator = value
        End Set
    End Property

    Public MustOverride Sub Close()

End Class

Public Class CsvOutputFile
    Inherits CsvFile

    Private writer As StreamWriter

    Public Sub New(ByVal path As String, Optional ByVal encode As System.Text.Encoding = Nothing)
        If encode Is Nothing Then encode = System.Text.Encoding.Default
        writer = New StreamWriter(path, False, encode)
    End Sub

    Public Sub New(ByVal stream As Stream, Optional ByVal encode As System.Text.Encoding = Nothing)
        If encode Is Nothing Then encode = System.Text.Encoding.Default
        writer = New StreamWriter(stream, encode)
    End Sub

    Public Sub AddColumn(ByVal Value As String, Optional ByVal surround As Boolean = False)
        ' Quotes the field when asked or when it holds a quote, doubling inner quotes, so He said
        ' "hi" becomes "He said ""hi""". A value containing the separator is quoted only when
        ' surround is True.
        If surround OrElse (Value.IndexOf("""") >= 0) Then
            Value = Value.Replace("""", """""")
            columns.Add("""" & Value & """")
        Else
            columns.Add(Value)
        End If
    End Sub

    ''' <summary>
    ''' Passing False leaves the line open, so the next row's first field follows on it with no
    ''' separator between.
    ''' </summary>
    Public Sub OutputRow(Optional ByVal NewLine As Boolean = True)
        Dim i As Integer
        For i = 0 To columns.Count - 1
            If (i > 0) Then writer.Write(Me._Separator)
            writer.Write(columns(i))
        Next

        If NewLine Then writer.WriteLine()
        columns.Clear()
    End Sub

    Public Sub Flush()
        writer.Flush()
    End Sub

    Public Overrides Sub Close()
        If writer IsNot Nothing Then
            writer.Close()
        End If
        writer = Nothing
    End Sub
End Class

Public Class CsvInputFile
    Inherits CsvFile

    Private reader As StreamReader

    Public Sub New(ByVal path As String, Optional ByVal encode As System.Text.Encoding = Nothing)
        If encode Is Nothing Then encode = System.Text.Encoding.Default
        reader = New StreamReader(path, encode)
    End Sub

    Public Sub New(ByVal stream As Stream, Optional ByVal encode As System.Text.Encoding = Nothing)
        If encode Is Nothing Then encode = System.Text.Encoding.Default
        reader = New StreamReader(stream, encode)
    End Sub

    Public Overrides Sub Close()
        If reader IsNot Nothing Then
            reader.Close()
        End If
        reader = Nothing
    End Sub

    Public Function Read() As Boolean
        ' Each physical line is one record, so a quoted field cannot span lines.
        Dim line As String = reader.ReadLine()
        Dim builder As StringBuilder
        Dim c As Char

        columns.Clear()

        If line Is Nothing Then Return False

        ' isInColumn means inside a quoted field; quoted means a quote was just seen there, either
        ' the closing one or the first of a doubled pair.
        Dim isInColumn As Boolean = False
        Dim quoted As Boolean = False
        builder = New StringBuilder()

        For Each c In line

            If isInColumn Then
                ' 引用符の中にいる
                If quoted Then
                    ' Any character but a second quote closes the field and is then handled as if
                    ' outside quotes. Example: "a""b",c yields a"b and c.
                    If c <> """"c Then
                        ' 引用符を終了した後に引用符とセパレータ以外の文字が来た場合エラーとせず引用符から抜ける
                        ' （＝引用符の外にいる場合と同じ処理）
                        isInColumn = False
                        quoted = False
                    End If
                End If
            End If

            If (c = """"c) Then
                If (Not isInColumn) Then
                    'カラム開始の引用符
                    isInColumn = True
                ElseIf (Not quoted) Then
                    '引用符にいるときに引用符を見つけた場合quotedフラグを立てる
                    quoted = True
                Else
                    'カラム内の2個連続した引用符はエスケープされた1文字の引用符
                    builder.Append(c)
                    quoted = False
                End If
            ElseIf (isInColumn) Then
                builder.Append(c)
            ElseIf (c = Me._Separator) Then
                columns.Add(builder.ToString())
                builder = New StringBuilder()
            Else
                builder.Append(c)
            End If
        Next

        ' The last field is always added, so an empty line yields one empty column.
        columns.Add(builder.ToString())
        Return True
    End Function

    Public ReadOnly Property ColumnCount() As Integer
        Get
            If (columns Is Nothing) Then Return 0
            Return columns.Count
        End Get
    End Property

    Default Public ReadOnly Property Column(ByVal index As Integer) As String
        Get
            ' An index past the last parsed field reads as an empty string.
            If (columns.Count > index) Then Return CStr(columns(index))
            Return ""
        End Get
    End Property

End Class
