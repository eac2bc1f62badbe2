' Supplies shared Encoding instances and the lists of encodings the program offers. The
' Unicode-family encodings are module-level singletons with byte order marks enabled, and
' ConvertDocumentFactory relies on those preambles for detection. The source, destination and
' all-encoding lists are built on first read and then cached. The first two combine the Unicode
' list with the user's EncodingList from SettingManager.Settings. A settings change therefore
' shows only after ClearEncodingList drops them and raises EncodingListChanged.
Imports System.Text
Imports System.ComponentModel
Imports iConverter.Configuration

Namespace Core

Public Module EncodingManager

    ''' <summary>
    ''' UTF-7 is exposed but not added to UnicodeEncodingList, so DetectFileEncoding does not
    ''' consider it.
    ''' </summary>
    Private _utf7 As New UTF7Encoding

    ''' <summary>
    ''' True makes GetPreamble return EF BB BF. GetBytes itself does not write it.
    ''' </summary>
    Private _utf8 As New UTF8Encoding(True) 'BOM

    ''' <summary>
    ''' The arguments are bigEndian then byteOrderMark, so this is UTF-16 big-endian with a
    ''' preamble. The other three constructors follow the same pattern.
    ''' </summary>
    Private _unicodeBE As New UnicodeEncoding(True, True)

    Private _unicodeLE As New UnicodeEncoding(False, True)

    Private _utf32BE As New UTF32Encoding(True, True)

    Private _utf32LE As New UTF32Encoding(False, True)

    Public ReadOnly Property UTF32BigEndian As UTF32Encoding
        Get
            Return _utf32BE
        End Get
    End Property

    Public ReadOnly Property UTF32LittleEndian As UTF32Encoding
        Get
            Return _utf32LE
        End Get
    End Property

    Public ReadOnly Property UTF7 As UTF7Encoding
        Get
            Return _utf7
        End Get
    End Property

    Public ReadOnly Property UTF8 As UTF8Encoding
        Get
            Return _utf8
        End Get
    End Property

    Public ReadOnly Property UnicodeBigEndian As UnicodeEncoding
        Get
            Return _unicodeBE
        End Get
    End Property

    Public ReadOnly Property UnicodeLittleEndian As UnicodeEncoding
        Get
            Return _unicodeLE
        End Get
    End Property

    Dim _UnicodeEncodingList As EncodingList

    Public ReadOnly Property UnicodeEncodingList As EncodingList
        Get
            ' Holds five encodings in this order: UTF-8, UTF-16 BE, UTF-16 LE, UTF-32 BE, UTF-32
            ' LE. ConvertDocumentFactory reorders them by preamble length for detection.
            If _UnicodeEncodingList Is Nothing Then
                _UnicodeEncodingList = New EncodingList
                _UnicodeEncodingList.Add(_utf8) 'BOM
                _UnicodeEncodingList.Add(_unicodeBE)
                _UnicodeEncodingList.Add(_unicodeLE)
                _UnicodeEncodingList.Add(_utf32BE)
                _UnicodeEncodingList.Add(_utf32LE)
            End If
            Return _UnicodeEncodingList
        End Get
    End Property

    ''' <summary>
    ''' Captured when the module is first initialized.
    ''' </summary>
    Private _DefaultEncoding = [Encoding].Default

    Public ReadOnly Property DefaultEncoding As [Encoding]
        Get
            Return _DefaultEncoding
        End Get
    End Property

    Private _SourceEncodingList As EncodingList
    ''' <summary>
    ''' 获取一个可枚举的源编码集合
    ''' </summary>
    Public ReadOnly Property SourceEncodingList As EncodingList
        Get
            ' The order is the system default first, then the user's list, then the Unicode list.
            ' The settings are read only at this first build.
            If _SourceEncodingList Is Nothing Then
                _SourceEncodingList = New EncodingList
                _SourceEncodingList.Add(DefaultEncoding)
                _SourceEncodingList.AddRange(SettingManager.Settings.EncodingList)
                _SourceEncodingList.AddRange(UnicodeEncodingList)
            End If
            Return _SourceEncodingList
        End Get
    End Property

    Private _DestinationEncodingList As EncodingList
    ''' <summary>
    ''' 获取一个可枚举的目标编码集合
    ''' </summary>
    ''' <value>一个 <seealso cref="EncodingList">IEnmerable(of Encoding)</seealso> 集合 </value>
    Public ReadOnly Property DestinationEncodingList As EncodingList
        Get
            If _DestinationEncodingList Is Nothing Then
                _DestinationEncodingList = New EncodingList
                _DestinationEncodingList.AddRange(UnicodeEncodingList)
                ' The user's encodings are appended after the Unicode ones, and only when the
                ' setting is on at build time.
                If SettingManager.Settings.isUseAdvancedDestinationEncodingList Then
                    _DestinationEncodingList.AddRange(SettingManager.Settings.EncodingList)
                End If
            End If
            Return _DestinationEncodingList
        End Get
    End Property

    ''' <summary>
    ''' 清除目前所使用的编码列表
    ''' </summary>
    Public Sub ClearEncodingList()
        ' AllEncodings is not reset, since it does not depend on settings. The next read of either
        ' list rebuilds it from the current settings.
        _SourceEncodingList = Nothing
        _DestinationEncodingList = Nothing
        ' The sender is Nothing because a module has no instance.
        RaiseEvent EncodingListChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Event EncodingListChanged(sender As Object, e As EventArgs)

    Private _AllEncodings As EncodingList
    ''' <summary>
    ''' 获取一个所有可用编码的集合
    ''' </summary>
    Public ReadOnly Property AllEncodings As EncodingList
        Get
            If _AllEncodings Is Nothing Then
                ' Holds one Encoding for each code page the runtime reports, and is cached once
                ' built.
                Dim encodings = [Encoding].GetEncodings.Select(Function(ei) [Encoding].GetEncoding(ei.CodePage))
                _AllEncodings = New EncodingList(encodings)
            End If
            Return _AllEncodings
        End Get
    End Property

    ''' <summary>
    ''' 判断一个编码是否属于支持的 unicode 系列
    ''' </summary>
    ''' <param name="encoding">用于测试的 <see cref="[Encoding]"></see></param>
    Public Function IsUnicodeEncoding(encoding As [Encoding]) As Boolean
        Return UnicodeEncodingList.Contains(encoding)
    End Function

End Module
End Namespace
