' Builds the file dialog filter string and classifies file names by extension, both from lists in
' SettingManager.Settings. For each known extension, the filter pairs a display name from the
' FileExtensionManagerResource resources with a wildcard pattern. It then adds an all-files entry
' and is cached until RefreshFilterString. The extension checks read the settings on every call.
Imports iConverter.Configuration
Imports System.IO

Namespace Core
''' <summary>
''' 通过设置文件中的值提供可用的或已知的文件扩展名集合用于对话框返回的过滤值
''' </summary>
    Public Module FileExtensionManager

        ''' <summary>
        ''' Created on the first read of ResourceManager and reused after that.
        ''' </summary>
        Dim resourceMan As Global.System.Resources.ResourceManager


        ''' <summary>
        '''  返回此类用到的资源集。
        ''' </summary>
        Private ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("iConverter.FileExtensionManagerResource", GetType(FileExtensionManager).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        Dim _filterstr As String
        ''' <summary>
        ''' 获取一个值，供过滤对话框选定文件位置或执行操作的过滤字符串值
        ''' </summary>
        ReadOnly Property Filter As String
            Get
                ' Built on first read and reused until RefreshFilterString clears it, so
                ' KnowFileExtensions edits do not show before then.
                If String.IsNullOrEmpty(_filterstr) Then
                    _filterstr = MakeFilterString()
                End If
                Return _filterstr
            End Get
        End Property

        Private Function GetFilterString(TypeName As String) As String
            ' For .txt this gives the resource text for key .txt followed by (*.txt)|*.txt. A
            ' missing key yields Nothing, which Format renders as empty text.
            Return String.Format("{0} (*{1})|*{1}", ResourceManager.GetString(TypeName), TypeName)
        End Function

        Private Function MakeFilterString() As String
            ' Entries need the leading dot to produce patterns like *.txt. The .* entry is
            ' appended so that all files always come last.
            Dim types = SettingManager.Settings.KnowFileExtensions.Cast(Of String).ToList ' 用户可用文件格式
            types.Add(".*")
            Dim filterstrings = types.Select(AddressOf GetFilterString)
            ' Joining with | gives the alternating description|pattern sequence that file dialogs
            ' read, e.g. Text (*.txt)|*.txt|All (*.*)|*.*.
            Return String.Join("|", filterstrings)
        End Function

        ''' <summary>
        ''' 清除缓存的过滤字符串，下次读取 <see cref="Filter"/> 时重新生成
        ''' </summary>
        Public Sub RefreshFilterString()
            _filterstr = Nothing
        End Sub

        ''' <summary>
        ''' 判断一个文件是否介于打开操作的可用对话框中可以出现的文件
        ''' </summary>
        Public Function IsKnowFileExtension(filename As String) As Boolean
            ' Unlike Filter, this reads the current setting each time, with no caching.
            Return CheckExtensionContains(filename, SettingManager.Settings.KnowFileExtensions)
        End Function

        ''' <summary>
        ''' 判断一个文件是否保存了可执行代码的或无法用记事本打开的文件扩展名
        ''' </summary>
        Public Function IsNotbeOpendFileExtension(filename As String) As Boolean
            Return CheckExtensionContains(filename, SettingManager.Settings.NotbeOpendFileExtensions)
        End Function

        Private Function CheckExtensionContains(filename As String, collection As System.Configuration.CommaDelimitedStringCollection) As Boolean
            If String.IsNullOrEmpty(filename) = False Then
                ' GetExtension keeps the leading dot, e.g. ".txt", so collection entries need it
                ' too. Case is ignored. Null, empty or extensionless names return False.
                Dim extension = Path.GetExtension(filename)
                If String.IsNullOrEmpty(extension) = False AndAlso collection.Cast(Of String).Contains(extension, StringComparer.OrdinalIgnoreCase) Then
                    Return True
                End If
            End If
            Return False
        End Function

    End Module
End Namespace
