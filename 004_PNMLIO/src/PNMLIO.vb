' Converts between PNMLDocument objects and XML by passing readers and writers to a
' PNMLDocumentSerializer through its IXmlSerializable interface, and supplies XML readers and
' writers over files or in-memory text. Callers open a reader or writer with one of the factory
' functions and then pass it to Import or Export. The factories return their readers and writers
' still open, so the caller must close them to release the file and flush pending output.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports PNML

Public Module PNMLIO
    ''' <summary>
    ''' Imports PNML from a reader.
    ''' </summary>
    ''' <param name="reader">PNML reader to import from.</param>
    ''' <returns>Imported <see cref="PNMLDocument"/>.</returns>
    Public Function Import(reader As XmlReader) As PNMLDocument
        Dim deserializer As New PNMLDocumentSerializer
        Dim serializable As IXmlSerializable = deserializer
        ' ReadXml fills the serializer's Document from the reader's current position, so the
        ' document is read back only after this call returns.
        serializable.ReadXml(reader)
        Return deserializer.Document
    End Function

    ''' <summary>
    ''' Exports a PNML document to a writer.
    ''' </summary>
    ''' <param name="doc">The document to export.</param>
    ''' <param name="writer">The writer to export into.</param>
    Public Sub Export(doc As PNMLDocument, writer As XmlWriter)
        Dim serializer As New PNMLDocumentSerializer
        Dim serializable As IXmlSerializable = serializer
        ' Document must be assigned before WriteXml, since the serializer writes from that
        ' property.
        serializer.Document = doc
        serializable.WriteXml(writer)
    End Sub

    ''' <summary>
    ''' Opens a file for reading.
    ''' </summary>
    ''' <param name="filePath">The file path to open.</param>
    ''' <returns>An xml reader to read the file.</returns>
    Public Function XmlFileReader(filePath As String) As XmlTextReader
        Dim stream As New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Dim reader As New XmlTextReader(stream)
        ' Without a resolver, the reader does not fetch external DTDs or entities that the
        ' file refers to.
        reader.XmlResolver = Nothing
        Return reader
    End Function

    ''' <summary>
    ''' Opens a file for writing.
    ''' </summary>
    ''' <param name="filePath">The file path to open.</param>
    ''' <returns>An xml writer to write to the file.</returns>
    Public Function XmlFileWriter(filePath As String) As XmlTextWriter
        ' Static keeps one encoding instance across calls; passing False omits the UTF-8
        ' byte-order mark.
        Static encoding As UTF8Encoding = New UTF8Encoding(False)
        Dim writer As New XmlTextWriter(filePath, encoding)
        writer.Formatting = Formatting.Indented
        Return writer
    End Function

    ''' <summary>
    ''' Opens a text container for writing.
    ''' </summary>
    ''' <param name="content">The content to write into.</param>
    ''' <returns>An xml writer to write to the string.</returns>
    Public Function XmlStringWriter(content As StringBuilder) As XmlTextWriter
        Dim stringWriter As New StringWriter(content)
        ' Unlike XmlFileWriter, this writer keeps the default unindented formatting.
        Return New XmlTextWriter(stringWriter)
    End Function

    ''' <summary>
    ''' Opens a text container for reading.
    ''' </summary>
    ''' <param name="content">The content to read from.</param>
    ''' <returns>An xml reader to read from the string.</returns>
    Public Function XmlStringReader(content As String) As XmlTextReader
        Dim stringReader As New StringReader(content)
        Dim reader As New XmlTextReader(stringReader)
        ' As in XmlFileReader, external references are not resolved.
        reader.XmlResolver = Nothing
        Return reader
    End Function

End Module
