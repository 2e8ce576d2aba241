''' <summary>
''' Serializes values to and from binary streams for the cStream reader and writer contracts, in two
''' formats. The plain cBinaryStream format writes each value raw and ignores its tag, so a reader
''' must call the Read overloads with the same types in the same order as the writes. The tagged
''' format puts an Int32 type code and the tag string before each value, which lets its reader skip
''' items until the requested tag appears. Both formats store a null string as NothingString and an
''' element's empty or full state as one Boolean. The cFileStream classes only open a file and hand
''' the stream to the matching base.
''' </summary>
Public Class cBinaryStream

    '
    Public Class cReader
        Inherits cStream.cReader
        '
        Protected m_Reader As IO.BinaryReader
        'gcArrayBase=0 based.
        Protected Overrides ReadOnly Property ArrayBase() As cStream.eArrayBase
            Get
                ' Arrays handled through these streams are zero-based.
                Return cStream.eArrayBase.Zero
            End Get
        End Property
        '
        Public Overrides ReadOnly Property Position() As Long
            Get
                ' Byte offset in the underlying stream; it moves forward with every read.
                Return m_Reader.BaseStream.Position
            End Get
        End Property
        '
        Public Overrides ReadOnly Property BaseStream() As IO.Stream
            Get
                Return m_Reader.BaseStream
            End Get
        End Property
        '
        Public Overrides Property Reader() As IO.BinaryReader
            Get
                Return m_Reader
            End Get
            Set(ByVal value As IO.BinaryReader)
                m_Reader = value
            End Set
        End Property
        '
        Public Sub New(ByVal value As IO.Stream)
            ' A BinaryReader built on a stream uses UTF-8, so chars and strings must have been
            ' written by a BinaryWriter with the same encoding, as the writers here are.
            m_Reader = New IO.BinaryReader(value)
        End Sub
        '
        Public Sub New(ByVal filename As String)
            ' File.Open with only a mode asks for read and write access with no sharing, so the
            ' file must be writable and not held open elsewhere.
            m_Reader = New IO.BinaryReader(IO.File.Open(filename, IO.FileMode.Open))
        End Sub
        '
        Public Overrides Sub Close()
            ' Closing the BinaryReader also closes the stream beneath it.
            m_Reader.Close()
        End Sub
        '
        Public Overrides Sub ReadStart()
        End Sub
        '
        Public Overrides Sub ReadEnd()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Boolean)
            ' The tag is ignored: one byte is read as a Boolean, so the stream position alone
            ' decides which value comes back.
            value = m_Reader.ReadBoolean()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Double)
            value = m_Reader.ReadDouble()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Single)
            value = m_Reader.ReadSingle()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Short)
            value = m_Reader.ReadInt16()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Integer)
            value = m_Reader.ReadInt32()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As String)
            ' ReadString reads a length prefix and then the text. The NothingString sentinel
            ' written for a null comes back as Nothing, and so does any real string equal to it.
            value = m_Reader.ReadString
            If value.CompareTo(NothingString) = 0 Then
                value = Nothing
            End If
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Char)
            ' ReadChar decodes one character, which can take more than one byte under UTF-8.
            value = m_Reader.ReadChar
        End Sub
        '
        Public Overrides Function ReadIsEmptyElement() As Boolean
            'We know Boolean was written with Write(True | False)
            ' One marker byte: False marks an empty element and True a full one. The function
            ' returns True for an empty element.
            Return m_Reader.ReadBoolean = False
        End Function
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Byte)
            value = m_Reader.ReadByte()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Long)
            value = m_Reader.ReadInt64()
        End Sub
        '
    End Class
    '
    Public Class cWriter
        Inherits cStream.cWriter
        '
        Protected m_Writer As IO.BinaryWriter
        'gcArrayBase=0 based.
        Protected Overrides ReadOnly Property ArrayBase() As cStream.eArrayBase
            Get
                Return cStream.eArrayBase.Zero
            End Get
        End Property
        '
        Public Overrides ReadOnly Property Position() As Long
            Get
                Return m_Writer.BaseStream.Position
            End Get
        End Property
        '
        Public Overrides ReadOnly Property BaseStream() As IO.Stream
            Get
                Return m_Writer.BaseStream
            End Get
        End Property
        '
        Public Overrides Property Writer() As IO.BinaryWriter
            Get
                Return m_Writer
            End Get
            Set(ByVal value As IO.BinaryWriter)
                m_Writer = value
            End Set
        End Property
        '
        Public Sub New()
            ' With no argument the writer targets a fresh MemoryStream, whose bytes can be reached
            ' afterwards through BaseStream.
            Me.New(New IO.MemoryStream)
        End Sub
        '
        Public Sub New(ByVal filename As String)
            ' FileMode.Create makes the file, or truncates it if it already exists.
            m_Writer = New IO.BinaryWriter(IO.File.Open(filename, IO.FileMode.Create))
        End Sub
        '
        Protected Sub New(ByVal stream As IO.Stream)
            ' Protected, so only subclasses such as cFileStream.cWriter can pass in a stream of
            ' their own.
            m_Writer = New IO.BinaryWriter(stream)
        End Sub
        '
        Public Overrides Sub Close()
            ' Closing the writer flushes it and closes the underlying stream.
            m_Writer.Close()
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Boolean)
            ' Writes one byte, 1 for True and 0 for False; itemTag is not stored in this format.
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Double)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Single)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Short)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Integer)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As String)
            ' BinaryWriter rejects a null string, so the NothingString sentinel is written in its
            ' place, and the reader maps it back to Nothing.
            If value Is Nothing Then
                m_Writer.Write(NothingString)
            Else
                m_Writer.Write(value)
            End If
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Char)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub WriteEnd()
        End Sub
        '
        Public Overrides Sub WriteStart(ByVal value As String)
        End Sub
        '
        Public Overrides Sub WriteEmptyElement()
            ' One False byte marks an empty element, and WriteFullElement writes True;
            ' ReadIsEmptyElement reads this byte.
            m_Writer.Write(False)
        End Sub
        '
        Public Overrides Sub WriteFullElement()
            m_Writer.Write(True)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Byte)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Long)
            m_Writer.Write(value)
        End Sub
        '
    End Class
    '
End Class
''' <summary>
''' Keeps the same contract as cBinaryStream, but every item is written as an Int32 type code, then
''' the tag string, then the value, so the reader can pass over items it was not asked for.
''' </summary>
Public Class cBinaryStreamWithTags

    '
    Public Class cReader
        Inherits cStream.cReader
        '
        Protected m_Reader As IO.BinaryReader
        'gcArrayBase=0 based.
        Protected Overrides ReadOnly Property ArrayBase() As cStream.eArrayBase
            Get
                Return cStream.eArrayBase.Zero
            End Get
        End Property
        '
        Public Overrides ReadOnly Property Position() As Long
            Get
                Return m_Reader.BaseStream.Position
            End Get
        End Property
        '
        Public Overrides ReadOnly Property BaseStream() As IO.Stream
            Get
                Return m_Reader.BaseStream
            End Get
        End Property
        '
        Public Overrides Property Reader() As IO.BinaryReader
            Get
                Return m_Reader
            End Get
            Set(ByVal value As IO.BinaryReader)
                m_Reader = value
            End Set
        End Property
        '
        Public Sub New(ByVal value As IO.Stream)
            m_Reader = New IO.BinaryReader(value)
        End Sub
        '
        Public Sub New(ByVal filename As String)
            m_Reader = New IO.BinaryReader(IO.File.Open(filename, IO.FileMode.Open))
        End Sub
        '
        Public Overrides Sub Close()
            m_Reader.Close()
        End Sub
        '
        Public Overrides Sub ReadStart()
        End Sub
        '
        Public Overrides Sub ReadEnd()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Boolean)
            ' Every read first moves past items whose tags differ. This leaves the stream at the
            ' value of the first item tagged itag.
            SkipUnrecognizedItems(itag)
            value = m_Reader.ReadBoolean()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Double)
            SkipUnrecognizedItems(itag)
            value = m_Reader.ReadDouble()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Single)
            SkipUnrecognizedItems(itag)
            value = m_Reader.ReadSingle()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Short)
            SkipUnrecognizedItems(itag)
            value = m_Reader.ReadInt16()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Integer)
            SkipUnrecognizedItems(itag)
            value = m_Reader.ReadInt32()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As String)
            SkipUnrecognizedItems(itag)
            value = m_Reader.ReadString
            If value.CompareTo(NothingString) = 0 Then
                value = Nothing
            End If
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Char)
            SkipUnrecognizedItems(itag)
            value = m_Reader.ReadChar
        End Sub
        '
        Public Overrides Function ReadIsEmptyElement() As Boolean
            ' The element marker is stored with an empty tag, so the search stops at the first
            ' item whose tag is "".
            SkipUnrecognizedItems("")
            'We know Boolean was written with Write(True | False)
            Return m_Reader.ReadBoolean = False
        End Function
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Byte)
            SkipUnrecognizedItems(itag)
            value = m_Reader.ReadByte()
        End Sub
        '
        Public Overrides Sub Read(ByVal itag As String, ByRef value As Long)
            SkipUnrecognizedItems(itag)
            value = m_Reader.ReadInt64()
        End Sub
        '
        Private Sub SkipUnrecognizedItems(ByVal itag As String)
            ' Each pass consumes one item header. The loop ends right after the header whose tag
            ' matches, with that item's value still unread.
            Do Until ItemMatchesTag(itag)
            Loop
        End Sub
        ''' <summary>
        ''' Reads a type code and a tag. On a match it returns True at once; otherwise it reads and
        ''' drops the value according to the type code and returns False. For items (Int32 "Width"
        ''' 12) then (Double "Height" 2.5), Read("Height", d) skips four bytes for Width and then
        ''' reads 2.5.
        ''' </summary>
        Private Function ItemMatchesTag(ByVal itag As String) As Boolean
            Try
                Dim typeCode As Integer
                typeCode = m_Reader.ReadInt32()
                ' Only the tag is compared. A matching tag with a different type code still
                ' counts, and the value is then read with the caller's type.
                If m_Reader.ReadString() = itag Then Return True
                Select Case CType(typeCode, TypeCode)
                    Case System.TypeCode.Boolean : m_Reader.ReadBoolean()
                    Case System.TypeCode.Char : m_Reader.ReadChar()
                    Case System.TypeCode.SByte : m_Reader.ReadSByte()
                    Case System.TypeCode.Byte : m_Reader.ReadByte()
                    Case System.TypeCode.Int16 : m_Reader.ReadInt16()
                    Case System.TypeCode.UInt16 : m_Reader.ReadUInt16()
                    Case System.TypeCode.Int32 : m_Reader.ReadInt32()
                    Case System.TypeCode.UInt32 : m_Reader.ReadUInt32()
                    Case System.TypeCode.Int64 : m_Reader.ReadInt64()
                    Case System.TypeCode.UInt64 : m_Reader.ReadUInt64()
                    Case System.TypeCode.Single : m_Reader.ReadSingle()
                    Case System.TypeCode.Double : m_Reader.ReadDouble()
                    Case System.TypeCode.Decimal : m_Reader.ReadDecimal()
                    Case System.TypeCode.String : m_Reader.ReadString()
                    ' A type code outside this list cannot be skipped, because the size of its
                    ' value is unknown.
                    Case Else : Throw New Exception("ZENLELIXCommon.cException.eType.UnknownVersion")
                End Select
                Return False
            Catch ex As Exception
                ' Any failure, including running off the end of the stream when the tag never
                ' appears, is reported with the same UnknownVersion message.
                Throw New Exception("ZENLELIXCommon.cException.eType.UnknownVersion")
            End Try
        End Function
        '
    End Class
    '
    Public Class cWriter
        Inherits cStream.cWriter
        '
        Protected m_Writer As IO.BinaryWriter
        'gcArrayBase=0 based.
        Protected Overrides ReadOnly Property ArrayBase() As cStream.eArrayBase
            Get
                Return cStream.eArrayBase.Zero
            End Get
        End Property
        '
        Public Overrides ReadOnly Property Position() As Long
            Get
                Return m_Writer.BaseStream.Position
            End Get
        End Property
        '
        Public Overrides ReadOnly Property BaseStream() As IO.Stream
            Get
                Return m_Writer.BaseStream
            End Get
        End Property
        '
        Public Overrides Property Writer() As IO.BinaryWriter
            Get
                Return m_Writer
            End Get
            Set(ByVal value As IO.BinaryWriter)
                m_Writer = value
            End Set
        End Property
        '
        Public Sub New()
            Me.New(New IO.MemoryStream)
        End Sub
        '
        Public Sub New(ByVal filename As String)
            m_Writer = New IO.BinaryWriter(IO.File.Open(filename, IO.FileMode.Create))
        End Sub
        '
        Protected Sub New(ByVal stream As IO.Stream)
            m_Writer = New IO.BinaryWriter(stream)
        End Sub
        '
        Public Overrides Sub Close()
            m_Writer.Close()
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Boolean)
            ' The TypeCode enum is written through its Int32 value as four bytes, which matches
            ' the ReadInt32 in ItemMatchesTag. The length-prefixed tag follows, then the value.
            m_Writer.Write(TypeCode.Boolean)
            m_Writer.Write(itemTag)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Double)
            m_Writer.Write(TypeCode.Double)
            m_Writer.Write(itemTag)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Single)
            m_Writer.Write(TypeCode.Single)
            m_Writer.Write(itemTag)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Short)
            m_Writer.Write(TypeCode.Int16)
            m_Writer.Write(itemTag)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Integer)
            m_Writer.Write(TypeCode.Int32)
            m_Writer.Write(itemTag)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As String)
            ' A null value is stored as NothingString after the usual type code and tag.
            m_Writer.Write(TypeCode.String)
            m_Writer.Write(itemTag)
            If value Is Nothing Then
                m_Writer.Write(NothingString)
            Else
                m_Writer.Write(value)
            End If
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Char)
            m_Writer.Write(TypeCode.Char)
            m_Writer.Write(itemTag)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub WriteEnd()
        End Sub
        '
        Public Overrides Sub WriteStart(ByVal value As String)
        End Sub
        '
        Public Overrides Sub WriteEmptyElement()
            'We'll write a Boolean value with a Nothing-object name so that 
            'we can indicate the element and include no ending tag
            m_Writer.Write(TypeCode.[Boolean])
            ' The empty tag identifies the element marker that ReadIsEmptyElement searches for.
            ' False means empty here, and WriteFullElement writes True the same way.
            m_Writer.Write("")
            m_Writer.Write(False)
        End Sub
        '
        Public Overrides Sub WriteFullElement()
            'We'll write a Boolean value with a Nothing-object name so that 
            'we can indicate the element and we will include the start and end tags
            m_Writer.Write(TypeCode.[Boolean])
            m_Writer.Write("")
            m_Writer.Write(True)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Byte)
            ' TypeCode.Byte tells a skipping reader to pass over exactly one byte.
            m_Writer.Write(TypeCode.Byte)
            m_Writer.Write(itemTag)
            m_Writer.Write(value)
        End Sub
        '
        Public Overrides Sub Write(ByVal itemTag As String, ByVal value As Long)
            m_Writer.Write(TypeCode.Int64)
            m_Writer.Write(itemTag)
            m_Writer.Write(value)
        End Sub
        ''--------------------------------------------------------------
    End Class
    '
End Class

''' <summary>
''' Opens a file and passes the stream to the plain binary reader or writer. The reader opens an
''' existing file; the writer creates the file or truncates an existing one.
''' </summary>
Public Class cFileStream
    '
    Public Class cReader
        Inherits cBinaryStream.cReader
        '
        Public Sub New(ByVal filename As String)
            MyBase.New(IO.File.Open(filename, IO.FileMode.Open))
        End Sub
        '
    End Class
    '
    Public Class cWriter
        Inherits cBinaryStream.cWriter
        '
        Public Sub New(ByVal filename As String)
            MyBase.New(IO.File.Open(filename, IO.FileMode.Create))
        End Sub
        '
    End Class
    '
End Class
''' <summary>
''' Works like cFileStream but for the tagged format, so a file written by one pair is not laid out
''' for the other pair's reader.
''' </summary>
Public Class cFileStreamWithTags
    '
    Public Class cReader
        Inherits cBinaryStreamWithTags.cReader
        '
        Public Sub New(ByVal filename As String)
            MyBase.New(IO.File.Open(filename, IO.FileMode.Open))
        End Sub
        '
    End Class
    '
    Public Class cWriter
        Inherits cBinaryStreamWithTags.cWriter
        '
        Public Sub New(ByVal filename As String)
            MyBase.New(IO.File.Open(filename, IO.FileMode.Create))
        End Sub
        '
    End Class
    '
End Class
