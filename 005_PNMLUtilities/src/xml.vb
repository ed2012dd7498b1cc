' Copies the current element and its content into an in-memory XmlTextReader, then closes the
' source reader.
Imports System.Xml
Imports System.String
Imports System.IO

Public Module XML
    Public Function TextReaderFromReader(ByVal rdr As XmlReader) As XmlTextReader
        rdr.MoveToContent()
        TextReaderFromReader = New XmlTextReader(New StringReader(rdr.ReadOuterXml()))
        rdr.Close()
    End Function
End Module
