' Builds ConvertDocument instances, either blank or from a file, and reloads a document's text
' from disk. Opening a file first checks its leading bytes against the byte order marks of
' EncodingManager's Unicode encodings. It then reads the text with the detected encoding, which
' becomes both content and source encoding, with UTF-8 as the destination. The preamble table is
' module state, built on the first detection and kept afterwards. EncodingConverter uses
' IsFromFile and ReOpen to decode an unedited file again with a newly chosen source encoding.
Imports System.IO
Imports System.Text
Imports iConverter.Models

Namespace Core

    Public Module ConvertDocumentFactory

        ''' <summary>
        ''' Replaces Content by decoding the file on disk with SourceEncoding; only Content is
        ''' assigned. Throws InvalidOperationException when FileName is empty or missing on disk, or
        ''' SourceEncoding is Nothing.
        ''' </summary>
        Public Sub ReOpen(doc As Models.ConvertDocument)
            If doc Is Nothing Then
                Throw New ArgumentNullException("Doc")
            End If

            If String.IsNullOrEmpty(doc.FileName) OrElse File.Exists(doc.FileName) = False OrElse doc.SourceEncoding Is Nothing Then
                Throw New InvalidOperationException
            End If

            doc.Content = My.Computer.FileSystem.ReadAllText(doc.FileName, doc.SourceEncoding)
        End Sub

        ''' <summary>
        ''' 创建一个拥有默认值的未保存的 <see cref="ConvertDocument">文档实例</see>
        ''' </summary>
        Public Function CreateNew() As ConvertDocument
            ' Text starts in the system default encoding and targets UTF-8 with a BOM.
            Dim doc = New ConvertDocument
            With doc
                .Name = "Untitled"
                .ContentEncoding = EncodingManager.DefaultEncoding
                .SourceEncoding = EncodingManager.DefaultEncoding
                .DestinationEncoding = EncodingManager.UTF8
            End With
            Return doc
        End Function

        ''' <summary>
        ''' 根据一个文件名将创建一个已保存的 <see cref="Models.ConvertDocument">文档实例</see>
        ''' </summary>
        Public Function CreateFromFile(filename As String) As ConvertDocument
            If String.IsNullOrEmpty(filename) OrElse String.IsNullOrWhiteSpace(filename) Then
                Throw New ArgumentNullException("filename")
            End If
            If File.Exists(filename) = False Then
                Throw New ArgumentException("File isnot Exites", "filename")
            End If
            Dim fi = New FileInfo(filename)
            ' Falls back to Encoding.Default when no byte order mark matches.
            Dim ecd = DetectFileEncoding(fi.FullName)
            Dim str = My.Computer.FileSystem.ReadAllText(fi.FullName, ecd)
            Dim doc = New ConvertDocument(fi.FullName, str)
            With doc
                .Name = fi.Name
                .ContentEncoding = ecd
                .SourceEncoding = ecd
                .DestinationEncoding = EncodingManager.UTF8
            End With
            Return doc
        End Function

        ''' <summary>
        ''' Maps each Unicode encoding to its byte order mark. Filled once, on first detection.
        ''' </summary>
        Private _Encodingdict As Dictionary(Of Encoding, Byte())
        Private Sub CreateDetectEncodingDict()
            _Encodingdict = New Dictionary(Of Encoding, Byte())
            ' Longer preambles first: the UTF-32 LE mark FF FE 00 00 begins with the UTF-16 LE mark FF FE.
            For Each econd In EncodingManager.UnicodeEncodingList.OrderByDescending(Function(x) x.GetPreamble.Length)
                _Encodingdict.Add(econd, econd.GetPreamble)
            Next
        End Sub

        ''' <summary>
        ''' 判断一个文件内所有的字符所使用的编码，暂只支持判断 unicode 系列编码
        ''' </summary>
        ''' <param name="filename">要判断编码的文件，不能为 null</param>
        ''' <exception cref="ArgumentNullException">如果 filename 为 null</exception>
        ''' <exception cref="ArgumentException">如果 filename 不是一个已存在的文件</exception>
        Private Function DetectFileEncoding(filename As String) As Encoding
            If String.IsNullOrEmpty(filename) OrElse String.IsNullOrWhiteSpace(filename) Then
                Throw New ArgumentNullException("filename")
            End If
            If File.Exists(filename) = False Then
                Throw New ArgumentException("File isnot Exites", "filename")
            End If

            If _Encodingdict Is Nothing Then
                CreateDetectEncodingDict()
            End If
            ' This is 4 with EncodingManager's encodings: the UTF-32 marks are four bytes, UTF-8
            ' three and UTF-16 two.
            Dim maxlen = _Encodingdict.Values.Max(Function(x) x.Length) '获取最大的需要判断的数组长度
            Dim fi = New FileInfo(filename)
            ' VB array bounds are inclusive, so this has maxlen + 1 elements; the Read fills at
            ' most the first maxlen.
            Dim buffer(maxlen) As Byte
            Dim readed As Integer
            Using fs = fi.OpenRead
                readed = fs.Read(buffer, 0, maxlen)
            End Using

            ' The first entry whose preamble matches wins; the entries are ordered so that a longer
            ' preamble is tried before one that begins it.
            For Each keypare In _Encodingdict
                ' Example: a file beginning FF FE 41 00 fails the UTF-32 LE mark FF FE 00 00 at
                ' the third byte. It then matches the UTF-16 LE mark FF FE, since only the
                ' preamble's length is compared.
                If StartsWith(keypare.Value, buffer) Then
                    Return keypare.Key
                End If
            Next

            Return Encoding.Default
        End Function

        ''' <summary>
        ''' 判断两个字节数组在较短的长度内的元素是否全部相同
        ''' </summary>
        Function StartsWith(x As Byte(), y As Byte()) As Boolean
            ' Compares only the first Math.Min(x.Length, y.Length) bytes, so an empty array
            ' matches anything. Nothing on either side gives False.
            If x IsNot Nothing AndAlso y IsNot Nothing Then
                Dim min = Math.Min(x.Length, y.Length)

                ' 逐一的比较每一个元素 - 使用 for 效率会高点
                For i = 0 To min - 1
                    If x(i) <> y(i) Then Return False
                Next
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' True only when FileName names a file that exists at the time of the call. doc must not
        ''' be Nothing.
        ''' </summary>
        Public Function IsFromFile(doc As ConvertDocument) As Boolean
            If String.IsNullOrEmpty(doc.FileName) = False AndAlso IO.File.Exists(doc.FileName) Then
                Return True
            End If
            Return False
        End Function

    End Module
End Namespace
