Option Explicit On

''' <summary>
''' Abstract base of the EXR readers and writers in clsBinaryStream.vb. Item tags name each value;
''' untagged formats ignore them.
''' </summary>
Public MustInherit Class cStream

    Public Enum eArrayBase
        Zero = 0
    End Enum

    ''' <summary>
    ''' Reads values in the order they were written.
    ''' </summary>
    Public MustInherit Class cReader
        ''' <summary>Written in place of a Nothing string.</summary>
        Protected Const NothingString As String = ChrW(0) & "Nothing" & ChrW(0)

        Protected MustOverride ReadOnly Property ArrayBase() As eArrayBase
        Public MustOverride ReadOnly Property Position() As Long
        Public MustOverride ReadOnly Property BaseStream() As IO.Stream
        Public MustOverride Property Reader() As IO.BinaryReader
        Public MustOverride Sub Close()
        Public MustOverride Sub ReadStart()
        Public MustOverride Sub ReadEnd()
        Public MustOverride Function ReadIsEmptyElement() As Boolean
        Public MustOverride Sub Read(ByVal itag As String, ByRef value As Boolean)
        Public MustOverride Sub Read(ByVal itag As String, ByRef value As Double)
        Public MustOverride Sub Read(ByVal itag As String, ByRef value As Single)
        Public MustOverride Sub Read(ByVal itag As String, ByRef value As Short)
        Public MustOverride Sub Read(ByVal itag As String, ByRef value As Integer)
        Public MustOverride Sub Read(ByVal itag As String, ByRef value As String)
        Public MustOverride Sub Read(ByVal itag As String, ByRef value As Char)
        Public MustOverride Sub Read(ByVal itag As String, ByRef value As Byte)
        Public MustOverride Sub Read(ByVal itag As String, ByRef value As Long)
    End Class

    ''' <summary>
    ''' Writes values one after the other.
    ''' </summary>
    Public MustInherit Class cWriter
        ''' <summary>Written in place of a Nothing string.</summary>
        Protected Const NothingString As String = ChrW(0) & "Nothing" & ChrW(0)

        Protected MustOverride ReadOnly Property ArrayBase() As eArrayBase
        Public MustOverride ReadOnly Property Position() As Long
        Public MustOverride ReadOnly Property BaseStream() As IO.Stream
        Public MustOverride Property Writer() As IO.BinaryWriter
        Public MustOverride Sub Close()
        Public MustOverride Sub WriteStart(ByVal value As String)
        Public MustOverride Sub WriteEnd()
        Public MustOverride Sub WriteEmptyElement()
        Public MustOverride Sub WriteFullElement()
        Public MustOverride Sub Write(ByVal itemTag As String, ByVal value As Boolean)
        Public MustOverride Sub Write(ByVal itemTag As String, ByVal value As Double)
        Public MustOverride Sub Write(ByVal itemTag As String, ByVal value As Single)
        Public MustOverride Sub Write(ByVal itemTag As String, ByVal value As Short)
        Public MustOverride Sub Write(ByVal itemTag As String, ByVal value As Integer)
        Public MustOverride Sub Write(ByVal itemTag As String, ByVal value As String)
        Public MustOverride Sub Write(ByVal itemTag As String, ByVal value As Char)
        Public MustOverride Sub Write(ByVal itemTag As String, ByVal value As Byte)
        Public MustOverride Sub Write(ByVal itemTag As String, ByVal value As Long)
    End Class

End Class
