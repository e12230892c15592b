' Reads, edits and writes the appSettings section of an XML configuration file held in memory as
' one XmlDocument. Load must run first, since it fills the document and records the path that Save
' later writes back to. GetValue, GetKeyList and SetValue all walk the add elements under
' configuration/appSettings and match on their key attribute. Values under the password key are
' stored as Base64 of their code page 932 bytes, and GetValue and SetValue convert them so callers
' see plain text.
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports System.Text

Public Class Config

    ''' <summary>
    ''' Only this key gets the Base64 conversion in GetValue and SetValue.
    ''' </summary>
    Public Const KeyPassword As String = "password"
    Private _FileInfo As System.IO.FileInfo
    Private _XmlDocument As XmlDocument

    Public ReadOnly Property Password() As String
        Get
            Return Me.GetValue(KeyPassword)
        End Get
    End Property

    Public Sub New()
        _XmlDocument = New XmlDocument()
    End Sub

    Public Sub Close()
        ' After Close the document is Nothing, so any later call on this instance that touches it
        ' fails.
        _XmlDocument = Nothing
    End Sub

    Public Function GetValue(ByVal Key As String) As String
        ' Returns an empty string when no add element has the key; the first match wins because
        ' the loop exits on it.
        Dim value As String = ""

        Dim node As XmlNode

        For Each node In _XmlDocument("configuration")("appSettings")
            If node.Name = "add" Then
                If node.Attributes.GetNamedItem("key").Value = Key Then
                    value = node.Attributes.GetNamedItem("value").Value
                    If Key = KeyPassword Then
                        value = Decoding(value)
                    End If
                    Exit For
                End If
            End If
        Next
        Return value
    End Function

    Public Sub Load(ByVal fileName As String)
        Try
            'ファイル情報
            _FileInfo = New System.IO.FileInfo(fileName)

            'ファイル操作
            Dim reader As System.IO.StreamReader = Nothing
            Dim xmlReader As XmlTextReader = Nothing
            Try
                reader = New System.IO.StreamReader(_FileInfo.FullName)
                xmlReader = New XmlTextReader(reader)

                _XmlDocument.Load(xmlReader)

            Catch ex As Exception
                Throw ex
            Finally
                If Not xmlReader Is Nothing Then
                    xmlReader.Close()
                End If
                If Not reader Is Nothing Then
                    reader.Close()
                End If
            End Try
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Function Decoding(ByVal value As String) As String
        ' Example: "YWJj" gives bytes 61 62 63, which code page 932 reads as "abc".
        Dim binData As Byte() = System.Convert.FromBase64String(value)
        Return System.Text.Encoding.GetEncoding(932).GetString(binData)
    End Function

    Public Function GetKeyList() As List(Of String)
        Dim retList As New List(Of String)
        Dim node As XmlNode

        For Each node In _XmlDocument("configuration")("appSettings")
            If node.Name = "add" Then
                ' Keys come back in document order, duplicates included.
                retList.Add(node.Attributes.GetNamedItem("key").Value)
            End If
        Next
        Return retList
    End Function

    ''' <summary>
    ''' Changes stay in memory until Save is called.
    ''' </summary>
    Public Sub SetValue(ByVal Key As String, ByVal Value As String)
        Dim found As Boolean = False
        Dim node As XmlNode

        For Each node In _XmlDocument("configuration")("appSettings")
            If node.Name = "add" Then
                If node.Attributes.GetNamedItem("key").Value = Key Then
                    found = True
                    If Key = KeyPassword Then
                        Value = Encoding(Value)
                    End If
                    node.Attributes.GetNamedItem("value").Value = Value
                    Exit For
                End If
            End If
        Next

        If Not found Then
            ' When no element matched, a new add element is appended at the end of appSettings,
            ' and the password is encoded the same way as in the update branch.
            node = _XmlDocument("configuration")("appSettings")
            Dim add As XmlElement = _XmlDocument.CreateElement("add")
            node.AppendChild(add)
            Dim attKey As XmlAttribute = _XmlDocument.CreateAttribute("key")
            attKey.Value = Key
            add.Attributes.Append(attKey)
            Dim attValue As XmlAttribute = _XmlDocument.CreateAttribute("value")
            attValue.Value = If(Key = KeyPassword, Encoding(Value), Value)
            add.Attributes.Append(attValue)
        End If
    End Sub

    Public Sub Save()
        Dim writer As XmlTextWriter = Nothing
        Try
            ' Overwrites the file given to Load as indented UTF-8, whatever encoding it was read
            ' with.
            writer = New XmlTextWriter(_FileInfo.FullName, System.Text.Encoding.UTF8)
            writer.Formatting = Formatting.Indented
            _XmlDocument.Save(writer)
        Finally
            If Not writer Is Nothing Then
                writer.Close()
            End If
        End Try
    End Sub

    Public Shared Function Encoding(ByVal value As String) As String
        Dim uniData As Byte() = System.Text.Encoding.GetEncoding(932).GetBytes(value)

        Return System.Convert.ToBase64String(uniData)
    End Function
End Class
