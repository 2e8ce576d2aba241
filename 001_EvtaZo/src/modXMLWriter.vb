Option Strict Off
Option Explicit On

Imports System.Xml

''' <summary>
''' XML list of the main elements an export or import went through, in order with their codes,
''' written beside the log as LogFileName &amp; ".xml". Adding or writing with no file open does
''' nothing, and so does closing it again.
''' </summary>
Module modXMLWriter

    Private mXMLWriter As XmlWriter
    Private mMainElements As New List(Of String())

    Friend Sub OpenXMLFile()
        CloseXMLFile()
        mMainElements.Clear()
        mXMLWriter = XmlWriter.Create(LogFileName & ".xml", New XmlWriterSettings With {.Indent = True})
        mXMLWriter.WriteStartDocument()
        mXMLWriter.WriteStartElement("ZenleLixXRevit")
    End Sub

    ''' <summary>
    ''' Queues one main element for WriteXMLElements. The callers give the last two arguments no
    ''' value, and they are not used.
    ''' </summary>
    Friend Sub XMLMainElementAdd(ByVal name As String, ByVal code As String, ByVal id As Integer,
                                 Optional ByVal subElements As Object = Nothing, Optional ByVal attributes As Object = Nothing)
        If mXMLWriter IsNot Nothing Then mMainElements.Add({name, code, id.ToString()})
    End Sub

    Friend Sub WriteXMLElements()
        If mXMLWriter Is Nothing Then Return
        For Each element As String() In mMainElements
            mXMLWriter.WriteStartElement("MainElement")
            mXMLWriter.WriteAttributeString("name", element(0))
            mXMLWriter.WriteAttributeString("code", element(1))
            mXMLWriter.WriteAttributeString("id", element(2))
            mXMLWriter.WriteEndElement()
        Next
        mMainElements.Clear()
    End Sub

    Friend Sub CloseXMLFile()
        If mXMLWriter Is Nothing Then Return
        mXMLWriter.WriteEndElement()
        mXMLWriter.WriteEndDocument()
        mXMLWriter.Close()
        mXMLWriter = Nothing
    End Sub

End Module
