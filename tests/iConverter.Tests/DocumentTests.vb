Imports iConverter.Core
Imports iConverter.Models

''' <summary>
''' Opening, creating, saving and re-reading documents, as the main window does through
''' ConvertDocumentFactory.
''' </summary>
Public Class DocumentTests
    Inherits TempFolderTest

    ''' <summary>
    ''' Writes the raw bytes under the test's temporary folder and returns the full path, so each
    ''' test controls exactly what the factory reads.
    ''' </summary>
    Private Function WriteFile(name As String, bytes As Byte()) As String
        Dim file = Path.Combine(Folder, name)
        IO.File.WriteAllBytes(file, bytes)
        Return file
    End Function

    Private Shared Function WithPreamble(encoding As Encoding, text As String) As Byte()
        ' The encoding's preamble bytes are placed before the encoded text. This builds both a
        ' file with a byte order mark and the exact bytes a save is expected to produce.
        Return encoding.GetPreamble().Concat(encoding.GetBytes(text)).ToArray()
    End Function

    <Theory>
    <InlineData(65001)>
    <InlineData(1200)>
    <InlineData(1201)>
    <InlineData(12000)>
    <InlineData(12001)>
    Public Sub OpenDetectsTheEncodingByItsByteOrderMark(codePage As Integer)
        ' Single throws unless the Unicode encoding list has exactly one entry with this code
        ' page. Comparing with Assert.Same below then checks that the document uses that shared
        ' instance.
        Dim expected = EncodingManager.UnicodeEncodingList.Single(Function(e) e.CodePage = codePage)
        Dim file = WriteFile("bom.txt", WithPreamble(expected, "Grüße, 世界"))

        Dim doc = ConvertDocumentFactory.CreateFromFile(file)

        Assert.Same(expected, doc.ContentEncoding)
        Assert.Same(expected, doc.SourceEncoding)
        ' The mixed Latin and CJK text only round-trips if the byte order mark was recognised and
        ' not read as text.
        Assert.Equal("Grüße, 世界", doc.Content)
        Assert.Equal("bom.txt", doc.Name)
        Assert.False(doc.IsChanged)
    End Sub

    <Fact>
    Public Sub OpenFallsBackToTheDefaultEncodingAndRefusesBadNames()
        Dim file = WriteFile("plain.txt", Encoding.ASCII.GetBytes("plain text"))
        ' The file has no byte order mark, so the encoding falls back to Encoding.Default.
        Assert.Equal(Encoding.Default, ConvertDocumentFactory.CreateFromFile(file).ContentEncoding)

        ' An empty name must raise ArgumentNullException, and a path that does not exist must
        ' raise ArgumentException.
        Assert.Throws(Of ArgumentNullException)(Function() ConvertDocumentFactory.CreateFromFile(""))
        Assert.Throws(Of ArgumentException)(Function() ConvertDocumentFactory.CreateFromFile(Path.Combine(Folder, "missing.txt")))
    End Sub

    <Fact>
    Public Sub NewDocumentIsUnchangedWithTheDefaultEncodings()
        Dim doc = ConvertDocumentFactory.CreateNew()

        Assert.False(doc.IsChanged)
        Assert.False(ConvertDocumentFactory.IsFromFile(doc))
        ' A new document takes its source encoding from EncodingManager.DefaultEncoding. Its
        ' destination is the shared UTF8 instance itself, not just an equal encoding.
        Assert.Equal(EncodingManager.DefaultEncoding, doc.GetSourceEncoding())
        Assert.Same(EncodingManager.UTF8, doc.GetDestinationEncoding())
    End Sub

    <Fact>
    Public Sub EditingTheTextMarksTheDocumentChangedAndNotifies()
        Dim doc = ConvertDocumentFactory.CreateFromFile(WriteFile("a.txt", WithPreamble(EncodingManager.UTF8, "same")))
        Dim changed As New List(Of String)
        AddHandler doc.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)

        ' Assigning the same text must not mark the document changed. Only a real difference sets
        ' IsChanged.
        doc.Content = "same"
        Assert.False(doc.IsChanged)

        doc.Content = "other"
        Assert.True(doc.IsChanged)
        Assert.Equal("other", doc.ContentString)
        ' Both Content and IsChanged must be raised through PropertyChanged, so bound views
        ' refresh.
        Assert.Contains("Content", changed)
        Assert.Contains("IsChanged", changed)
    End Sub

    <Fact>
    Public Sub SaveWritesTheDestinationEncodingAndKeepsABackupOnlyWhenAsked()
        Dim file = WriteFile("save.txt", WithPreamble(EncodingManager.UTF8, "old"))
        Dim doc = ConvertDocumentFactory.CreateFromFile(file)
        doc.DestinationEncoding = EncodingManager.UnicodeBigEndian
        doc.Content = "new"

        ' Save(False) writes the destination encoding (UTF-16 big-endian with BOM here), leaves no
        ' .bak file and clears IsChanged.
        doc.Save(False)
        Assert.Equal(WithPreamble(EncodingManager.UnicodeBigEndian, "new"), IO.File.ReadAllBytes(file))
        Assert.False(IO.File.Exists(file & ".bak"))
        Assert.False(doc.IsChanged)

        doc.Content = "newer"
        ' Save(True) keeps the previous file as file.bak. That is why the backup holds "new" and
        ' the file holds "newer".
        doc.Save(True)
        Assert.Equal(WithPreamble(EncodingManager.UnicodeBigEndian, "new"), IO.File.ReadAllBytes(file & ".bak"))
        Assert.Equal(WithPreamble(EncodingManager.UnicodeBigEndian, "newer"), IO.File.ReadAllBytes(file))
    End Sub

    <Fact>
    Public Sub SaveAsWritesTheOtherFileAndRenamesTheDocument()
        Dim doc = ConvertDocumentFactory.CreateNew()
        doc.Content = "text"
        Dim target = Path.Combine(Folder, "as.txt")

        ' Saving under another path also moves the document there: FileName and Name follow the
        ' target.
        doc.SaveToFile(False, target)
        Assert.Equal(WithPreamble(EncodingManager.UTF8, "text"), IO.File.ReadAllBytes(target))
        Assert.Equal(target, doc.FileName)
        Assert.Equal("as.txt", doc.Name)

        Dim advanced = Path.Combine(Folder, "adv.txt")
        ' Saving with an explicit encoding writes that encoding's BOM. Reopening the file detects
        ' UTF-32 little-endian from it.
        doc.SaveToFileWithEncoding(False, advanced, EncodingManager.UTF32LittleEndian)
        Assert.Equal(WithPreamble(EncodingManager.UTF32LittleEndian, "text"), IO.File.ReadAllBytes(advanced))
        Assert.Equal("adv.txt", doc.Name)
        Assert.Equal(EncodingManager.UTF32LittleEndian, ConvertDocumentFactory.CreateFromFile(advanced).ContentEncoding)
    End Sub

    <Fact>
    Public Sub ConvertRereadsTheFileOrTheTextWithTheSourceEncoding()
        Dim latin1 = Encoding.GetEncoding(28591)
        ' The file is written as UTF-8 bytes without a preamble, so "ü" and "ß" are each two
        ' bytes.
        Dim file = WriteFile("latin.txt", Encoding.UTF8.GetBytes("Grüße"))
        Dim doc = ConvertDocumentFactory.CreateFromFile(file)
        doc.ContentEncoding = latin1
        doc.SourceEncoding = latin1
        ' ReOpen re-reads with SourceEncoding. Latin-1 maps every byte to one character, so the
        ' text becomes mojibake with two characters for each of "ü" and "ß".
        ConvertDocumentFactory.ReOpen(doc)
        Assert.Equal(latin1.GetString(Encoding.UTF8.GetBytes("Grüße")), doc.Content)

        doc.SourceEncoding = Encoding.UTF8
        ' After switching the source to UTF-8, the same bytes decode back to "Grüße".
        ConvertDocumentFactory.ReOpen(doc)
        Assert.Equal("Grüße", doc.Content)
        ' Marking the conversion done must flag the document as both converted and changed.
        ' ContentEncoding is then the UTF8 instance it was re-read with.
        doc.SetIsConverteDone()
        Assert.True(doc.IsConverted)
        Assert.True(doc.IsChanged)
        Assert.Same(Encoding.UTF8, doc.ContentEncoding)

        ' ReEncoding turns the Latin-1 mojibake back into the original. This works because Latin-1
        ' decoding kept every byte, so nothing was lost.
        Assert.Equal("Grüße", EncodingConverter.ReEncoding(latin1.GetString(Encoding.UTF8.GetBytes("Grüße")), latin1, Encoding.UTF8))
    End Sub
End Class
