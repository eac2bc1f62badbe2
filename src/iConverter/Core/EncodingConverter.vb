' Converts a document's text between encodings, then passes the document through plugin processors
' and an optional sender. SetPlugins sets the processors and sender, and they stay in place for
' every later Convert call until SetPlugins is called again. Convert reinterprets text from
' ContentEncoding to SourceEncoding. It re-reads the file when the document is an unedited file,
' and re-encodes the bytes otherwise. It skips this step for Unicode content when the skip setting
' is on, and when the two encodings are equal. The shared helpers wrap Encoding calls so that
' empty input gives empty output.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports iConverter.Extensions

Namespace Core
    Public Class EncodingConverter

        Sub New()
            MyBase.New()
            Me.Processers = New List(Of Processer)
            Me.Send = Nothing
        End Sub

        ''' <summary>
        ''' 设置编码转换过程中用于处理文档的插件和一个发送者<see cref="Send"/>
        ''' </summary>
        ''' <param name="processers">一个可操作到用于编码转换的文档的实例列表，可以为 null</param>
        ''' <seealso cref="Processer"/>
        ''' <seealso cref="Send"/>
        Public Sub SetPlugins(Optional processers As IEnumerable(Of Processer) = Nothing, Optional send As Send = Nothing)
            ' The list instance is kept and refilled rather than replaced, and passing Nothing
            ' clears it. send is always overwritten, so omitting it removes any earlier sender.
            If Me.Processers Is Nothing AndAlso processers Is Nothing = False Then
                Me.Processers = New List(Of Processer)(processers)
            ElseIf Me.Processers Is Nothing AndAlso processers Is Nothing Then
                Me.Processers = New List(Of Processer)
            ElseIf processers Is Nothing Then
                Me.Processers.Clear()
            Else
                Me.Processers.Clear()
                Me.Processers.AddRange(processers)
            End If
            Me.Send = send
        End Sub

        Private Property Processers As List(Of Processer)
        Private Property Send As Send

        Public Sub Convert(doc As Models.ConvertDocument)
            If doc Is Nothing Then
                Throw New ArgumentNullException("Doc")
            End If
            ' The Unicode-skip check comes first, so isSkipUnicodeConversion wins even when
            ' ContentEncoding and SourceEncoding differ.
            If EncodingManager.IsUnicodeEncoding(doc.ContentEncoding) AndAlso SettingManager.Settings.isSkipUnicodeConversion Then
                '什么都不用做
            Else
                If doc.ContentEncoding.Equals(doc.SourceEncoding) Then
                    '什么都不用做
                Else
                    ' An unchanged document backed by an existing file is decoded again from its
                    ' original bytes with SourceEncoding. The in-memory text is not round-tripped
                    ' through ContentEncoding.
                    If doc.IsChanged = False AndAlso ConvertDocumentFactory.IsFromFile(doc) Then
                        ConvertDocumentFactory.ReOpen(doc)
                    Else
                        ' Example: the text é with ContentEncoding UTF-8 becomes the bytes C3 A9.
                        ' A single-byte SourceEncoding then decodes those as two characters.
                        doc.Content = ReEncoding(doc.Content, doc.ContentEncoding, doc.SourceEncoding)
                    End If
                End If
            End If

            ' Processors run in list order on the same document, each seeing the changes made
            ' before it. A processor that throws is logged, and the rest still run.
            If Me.Processers Is Nothing = False AndAlso Me.Processers.Count > 0 Then
                For Each item In Me.Processers
                    Try
                        item.Processing(doc)
                    Catch ex As Exception
                        My.Log.WriteException(ex) '对插件所组成的中间件，任何在插件中抛出的异常应该不会对主程序造成影响
                    End Try
                Next
            End If
            ' The sender runs after all processors. SetIsConverteDone is called even when a plugin
            ' or the sender threw.
            If Me.Send Is Nothing = False Then
                Try
                    Me.Send.SendTo(doc)
                Catch ex As Exception
                    My.Log.WriteException(ex) '对插件所组成的中间件，任何在插件中抛出的异常应该不会对主程序造成影响
                End Try
            End If
            doc.SetIsConverteDone()
        End Sub

        ''' <summary>
        ''' Nothing or empty bytes give String.Empty without calling the encoding. A Nothing
        ''' encoding throws ArgumentNullException with no parameter name.
        ''' </summary>
        Friend Shared Function GetString(encode As System.Text.Encoding, bytes As Byte()) As String
            If encode Is Nothing Then Throw New ArgumentNullException
            If bytes Is Nothing OrElse bytes.Length = 0 Then
                Return String.Empty
            End If
            Return encode.GetString(bytes)
        End Function

        Friend Shared Function GetBytes(encode As System.Text.Encoding, str As String) As Byte()
            If encode Is Nothing Then Throw New ArgumentNullException
            ' Whitespace-only text counts as empty: it yields no bytes, and ReEncoding turns it
            ' into String.Empty.
            If String.IsNullOrEmpty(str) OrElse String.IsNullOrWhiteSpace(str) Then
                Return New Byte() {} '返回的空数组
            End If
            Return encode.GetBytes(str)
        End Function

        ''' <summary>
        ''' Encodes str with strEncode and decodes the bytes with encode, so the characters are
        ''' reinterpreted, not preserved. Equal encodings return str unchanged.
        ''' </summary>
        Friend Shared Function ReEncoding(str As String, strEncode As System.Text.Encoding, encode As System.Text.Encoding) As String
            If encode Is Nothing OrElse strEncode Is Nothing Then Throw New ArgumentNullException
            If String.IsNullOrEmpty(str) OrElse String.IsNullOrWhiteSpace(str) Then
                Return String.Empty
            End If
            If strEncode.Equals(encode) Then
                Return str
            End If
            Dim bytes = GetBytes(strEncode, str)
            Return GetString(encode, bytes)
        End Function

        ''' <summary>
        ''' The byte-level counterpart to ReEncoding. Encoding.Convert decodes with srcEncoding and
        ''' re-encodes with dstEncoding, so the characters are kept. Empty or Nothing input gives an
        ''' empty array.
        ''' </summary>
        Friend Shared Function Convert(srcEncoding As System.Text.Encoding, dstEncoding As System.Text.Encoding, bytes As Byte()) As Byte()
            If srcEncoding Is Nothing OrElse dstEncoding Is Nothing Then Throw New ArgumentNullException
            If bytes Is Nothing OrElse bytes.Length = 0 Then
                Return New Byte() {} '返回的空数组
            End If
            Return Encoding.Convert(srcEncoding, dstEncoding, bytes)
        End Function

    End Class

End Namespace
