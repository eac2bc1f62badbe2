Imports System.ComponentModel
Imports System.IO
Imports System.Text

Namespace Models
    ''' <summary>
    ''' An open text document: its text, the file it belongs to, and the encodings it was decoded
    ''' with (ContentEncoding), is to be read as (SourceEncoding) and is written in
    ''' (DestinationEncoding).
    ''' </summary>
    Public Class ConvertDocument
        Implements Contracts.IConvertDocument, INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub Notify(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Sub New()
        End Sub

        ''' <summary>
        ''' A document read from a file starts unchanged.
        ''' </summary>
        Sub New(fileName As String, content As String)
            Me.FileName = fileName
            ContentString = content
        End Sub

        Private _name As String
        Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
                Notify("Name")
            End Set
        End Property

        Property FileName As String Implements Contracts.IConvertDocument.FileName
        Property IsConverted As Boolean

        Private _isChanged As Boolean
        Property IsChanged As Boolean Implements Contracts.IConvertDocument.IsChanged
            Get
                Return _isChanged
            End Get
            Set(value As Boolean)
                _isChanged = value
                Notify("IsChanged")
            End Set
        End Property

        Private ReadOnly _content As New System.Text.StringBuilder

        ''' <summary>
        ''' Another text marks the document changed.
        ''' </summary>
        Property Content As String Implements Contracts.IConvertDocument.Content
            Get
                Return ContentString
            End Get
            Set(value As String)
                If value <> ContentString Then
                    ContentString = value
                    IsChanged = True
                    Notify("Content")
                End If
            End Set
        End Property

        Public Property ContentString As String
            Get
                Return _content.ToString()
            End Get
            Set(ByVal value As String)
                ' Clear first so the setter replaces the text instead of appending; the builder
                ' instance stays.
                _content.Clear()
                _content.Append(value)
            End Set
        End Property

        Property ContentEncoding As Encoding
        Property SourceEncoding As Encoding
        Property DestinationEncoding As Encoding

        Function GetSourceEncoding() As Encoding Implements Contracts.IConvertDocument.GetSourceEncoding
            Return SourceEncoding
        End Function

        Function GetDestinationEncoding() As Encoding Implements Contracts.IConvertDocument.GetDestinationEncoding
            Return DestinationEncoding
        End Function

        ''' <summary>
        ''' The text is now decoded with SourceEncoding, and is to be written in DestinationEncoding.
        ''' </summary>
        Sub SetIsConverteDone()
            IsConverted = True
            ContentEncoding = SourceEncoding
            IsChanged = True
        End Sub

        Sub Save(isBackup As Boolean)
            WriteFile(isBackup, FileName, DestinationEncoding)
        End Sub

        Sub SaveToFile(isBackup As Boolean, fileName As String)
            SaveToFileWithEncoding(isBackup, fileName, DestinationEncoding)
        End Sub

        Sub SaveToFileWithEncoding(isBackup As Boolean, fileName As String, encoding As Encoding)
            WriteFile(isBackup, fileName, encoding)
            Me.FileName = fileName
            Name = Path.GetFileName(fileName)
        End Sub

        ''' <summary>
        ''' Writes the text with the encoding's preamble; a backup keeps the old file as name.bak.
        ''' </summary>
        Private Sub WriteFile(isBackup As Boolean, fileName As String, encoding As Encoding)
            If isBackup AndAlso File.Exists(fileName) Then File.Copy(fileName, fileName & ".bak", True)
            File.WriteAllText(fileName, ContentString, encoding)
            IsChanged = False
        End Sub
    End Class
End Namespace
