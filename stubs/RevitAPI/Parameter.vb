' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Namespace Autodesk.Revit.DB

    ''' <summary>A value held by an element under a definition.</summary>
    Public Class Parameter
        Private m_Value As Object

        Friend Sub New(owner As Element, def As Definition, st As StorageType)
            Element = owner
            Definition = def
            StorageType = st
        End Sub

        Public ReadOnly Property Element As Element
        Public ReadOnly Property Definition As Definition
        Public ReadOnly Property StorageType As StorageType
        Public Property IsReadOnly As Boolean
            Get
                Return m_ReadOnly
            End Get
            Friend Set(value As Boolean)
                m_ReadOnly = value
            End Set
        End Property
        Private m_ReadOnly As Boolean

        Public ReadOnly Property HasValue As Boolean
            Get
                Return m_Value IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsShared As Boolean
            Get
                Return TypeOf Definition Is ExternalDefinition
            End Get
        End Property

        ''' <summary>The raw value (Friend: set by the stand-in without read-only checks).</summary>
        Friend Property Value As Object
            Get
                Return m_Value
            End Get
            Set(v As Object)
                If v Is Nothing Then m_Value = Nothing : Return
                Select Case StorageType
                    Case StorageType.Double : m_Value = CDbl(v)
                    Case StorageType.Integer : m_Value = CInt(v)
                    Case StorageType.String : m_Value = CStr(v)
                    Case Else : m_Value = v
                End Select
            End Set
        End Property

        Public Function AsDouble() As Double
            Return If(StorageType = StorageType.Double AndAlso m_Value IsNot Nothing, CDbl(m_Value), 0.0)
        End Function

        Public Function AsInteger() As Integer
            Return If(StorageType = StorageType.Integer AndAlso m_Value IsNot Nothing, CInt(m_Value), 0)
        End Function

        Public Function AsString() As String
            Return If(StorageType = StorageType.String, CStr(m_Value), Nothing)
        End Function

        Public Function AsElementId() As ElementId
            Return If(StorageType = StorageType.ElementId AndAlso m_Value IsNot Nothing, CType(m_Value, ElementId), ElementId.InvalidElementId)
        End Function

        ''' <summary>The value as text (element ids give the element's name).</summary>
        Public Function AsValueString() As String
            Select Case StorageType
                Case StorageType.Double : Return AsDouble().ToString("0.###", Globalization.CultureInfo.InvariantCulture)
                Case StorageType.Integer : Return AsInteger().ToString()
                Case StorageType.String : Return AsString()
                Case StorageType.ElementId
                    Dim e = If(Element?.Document Is Nothing, Nothing, Element.Document.GetElement(AsElementId()))
                    Return If(e Is Nothing, "", e.Name)
            End Select
            Return Nothing
        End Function

        Private Function SetValue(v As Object, st As StorageType) As Boolean
            If IsReadOnly Then Throw New InvalidOperationException("The parameter is read-only.")
            If st <> StorageType Then Return False
            Value = v
            Element?.OnChanged()
            Return True
        End Function

        Public Function [Set](value As Double) As Boolean
            Return SetValue(value, StorageType.Double)
        End Function

        Public Function [Set](value As Integer) As Boolean
            Return SetValue(value, StorageType.Integer)
        End Function

        Public Function [Set](value As String) As Boolean
            Return SetValue(value, StorageType.String)
        End Function

        Public Function [Set](value As ElementId) As Boolean
            Return SetValue(value, StorageType.ElementId)
        End Function

        Friend Shared Function StorageOf(pt As ParameterType) As StorageType
            Select Case pt
                Case ParameterType.Text : Return StorageType.String
                Case ParameterType.Integer, ParameterType.YesNo : Return StorageType.Integer
                Case ParameterType.Material : Return StorageType.ElementId
                Case ParameterType.Invalid : Return StorageType.None
            End Select
            Return StorageType.Double
        End Function

        Friend Shared Function StorageOfValue(v As Object) As StorageType
            If TypeOf v Is Double OrElse TypeOf v Is Single Then Return StorageType.Double
            If TypeOf v Is Integer OrElse TypeOf v Is Boolean OrElse TypeOf v Is Short OrElse TypeOf v Is Long Then Return StorageType.Integer
            If TypeOf v Is String Then Return StorageType.String
            If TypeOf v Is ElementId Then Return StorageType.ElementId
            Return StorageType.None
        End Function
    End Class

    ''' <summary>The parameters of an element.</summary>
    Public Class ParameterSet
        Implements IEnumerable
        Private ReadOnly m_Items As List(Of Parameter)

        Friend Sub New(items As IEnumerable(Of Parameter))
            m_Items = items.ToList()
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Public Function ForwardIterator() As ParameterSetIterator
            Return New ParameterSetIterator(m_Items)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
    End Class

    Public Class ParameterSetIterator
        Private ReadOnly m_Items As List(Of Parameter)
        Private m_Index As Integer = -1

        Friend Sub New(items As List(Of Parameter))
            m_Items = items
        End Sub

        Public ReadOnly Property Current As Object
            Get
                Return If(m_Index >= 0 AndAlso m_Index < m_Items.Count, m_Items(m_Index), Nothing)
            End Get
        End Property

        Public Function MoveNext() As Boolean
            m_Index += 1
            Return m_Index < m_Items.Count
        End Function

        Public Sub Reset()
            m_Index = -1
        End Sub
    End Class

    ''' <summary>Name and kind of a parameter.</summary>
    Public MustInherit Class Definition
        Public Property Name As String
            Get
                Return m_Name
            End Get
            Friend Set(value As String)
                m_Name = value
            End Set
        End Property
        Private m_Name As String

        Public Property ParameterGroup As BuiltInParameterGroup = BuiltInParameterGroup.INVALID
        Public Property ParameterType As ParameterType
            Get
                Return m_Type
            End Get
            Friend Set(value As ParameterType)
                m_Type = value
            End Set
        End Property
        Private m_Type As ParameterType = ParameterType.Invalid
    End Class

    ''' <summary>Definition of a built-in or family parameter.</summary>
    Public Class InternalDefinition
        Inherits Definition

        Friend Sub New(bip As BuiltInParameter)
            BuiltInParameter = bip
            Name = bip.ToString()
        End Sub

        Friend Sub New(paramName As String)
            BuiltInParameter = BuiltInParameter.INVALID
            Name = paramName
        End Sub

        Public ReadOnly Property BuiltInParameter As BuiltInParameter
    End Class

    ''' <summary>Definition of a shared parameter (from the shared parameter file).</summary>
    Public Class ExternalDefinition
        Inherits Definition

        Friend Sub New(group As DefinitionGroup)
            OwnerGroup = group
        End Sub

        Public ReadOnly Property OwnerGroup As DefinitionGroup
        Public Property GUID As Guid
        Public Property Visible As Boolean = True
        Public Property UserModifiable As Boolean = True
        Public Property Description As String = ""
    End Class

    ''' <summary>Named only by the add-in (not in the host's API); holds nothing.</summary>
    Public Class ParameterDefinition
    End Class

    Public Class ExternalDefinitionCreationOptions
        Public Sub New(name As String, type As ParameterType)
            Me.Name = name
            Me.Type = type
        End Sub

        Public Property Name As String
        Public Property Type As ParameterType
        Public Property GUID As Guid = Guid.Empty
        Public Property Visible As Boolean = True
        Public Property UserModifiable As Boolean = True
        Public Property Description As String = ""
    End Class

    ''' <summary>A shared parameter file on disk (the host's tab-separated text format).</summary>
    Public Class DefinitionFile
        Friend Sub New(path As String)
            Filename = path
            Groups = New DefinitionGroups(Me)
            Dim groupIds As New Dictionary(Of String, DefinitionGroup)
            For Each line In IO.File.ReadAllLines(path)
                Dim f = line.Split(ControlChars.Tab)
                If f(0) = "GROUP" AndAlso f.Length >= 3 Then
                    groupIds(f(1)) = Groups.Add(f(2))
                ElseIf f(0) = "PARAM" AndAlso f.Length >= 7 AndAlso groupIds.ContainsKey(f(5)) Then
                    Dim d As New ExternalDefinition(groupIds(f(5))) With {.Name = f(2), .GUID = New Guid(f(1)),
                        .ParameterType = CType([Enum].Parse(GetType(ParameterType), f(3), True), ParameterType),
                        .Visible = f(6) = "1", .Description = If(f.Length > 7, f(7), ""), .UserModifiable = f.Length <= 8 OrElse f(8) = "1"}
                    groupIds(f(5)).Definitions.Items.Add(d)
                End If
            Next
        End Sub

        Public ReadOnly Property Filename As String
        Public ReadOnly Property Groups As DefinitionGroups

        ''' <summary>Writes the groups and definitions back to the file.</summary>
        Friend Sub Save()
            Dim t = ControlChars.Tab
            Dim sb As New Text.StringBuilder()
            sb.AppendLine("# This is a Revit shared parameter file.")
            sb.AppendLine("# Do not edit manually.")
            sb.AppendLine("*META" & t & "VERSION" & t & "MINVERSION")
            sb.AppendLine("META" & t & "2" & t & "1")
            sb.AppendLine("*GROUP" & t & "ID" & t & "NAME")
            For i = 0 To Groups.Items.Count - 1
                sb.AppendLine("GROUP" & t & (i + 1) & t & Groups.Items(i).Name)
            Next
            sb.AppendLine("*PARAM" & t & "GUID" & t & "NAME" & t & "DATATYPE" & t & "DATACATEGORY" & t & "GROUP" & t & "VISIBLE" & t & "DESCRIPTION" & t & "USERMODIFIABLE")
            For i = 0 To Groups.Items.Count - 1
                For Each d As ExternalDefinition In Groups.Items(i).Definitions.Items
                    sb.AppendLine(String.Join(t, "PARAM", d.GUID.ToString(), d.Name, d.ParameterType.ToString().ToUpperInvariant(), "",
                                              (i + 1).ToString(), If(d.Visible, "1", "0"), d.Description, If(d.UserModifiable, "1", "0")))
                Next
            Next
            IO.File.WriteAllText(Filename, sb.ToString())
        End Sub
    End Class

    Public Class DefinitionGroups
        Friend ReadOnly Items As New List(Of DefinitionGroup)
        Private ReadOnly m_File As DefinitionFile

        Friend Sub New(file As DefinitionFile)
            m_File = file
        End Sub

        Friend Function Add(name As String) As DefinitionGroup
            Dim g As New DefinitionGroup(m_File, name)
            Items.Add(g)
            Return g
        End Function

        ''' <summary>The group of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(name As String) As DefinitionGroup
            Get
                Return Items.FirstOrDefault(Function(g) g.Name = name)
            End Get
        End Property

        Public Function Create(name As String) As DefinitionGroup
            If Item(name) IsNot Nothing Then Throw New ArgumentException("A group with this name already exists.")
            Dim g = Add(name)
            m_File.Save()
            Return g
        End Function

    End Class

    Public Class DefinitionGroup
        Friend Sub New(file As DefinitionFile, groupName As String)
            Name = groupName
            Definitions = New Definitions(file, Me)
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Definitions As Definitions
    End Class

    Public Class Definitions
        Friend ReadOnly Items As New List(Of Definition)
        Private ReadOnly m_File As DefinitionFile
        Private ReadOnly m_Group As DefinitionGroup

        Friend Sub New(file As DefinitionFile, group As DefinitionGroup)
            m_File = file
            m_Group = group
        End Sub

        ''' <summary>The definition of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(name As String) As Definition
            Get
                Return Items.FirstOrDefault(Function(d) d.Name = name)
            End Get
        End Property

        ''' <summary>Adds a shared parameter to the group and saves the file.</summary>
        Public Function Create(options As ExternalDefinitionCreationOptions) As Definition
            If Item(options.Name) IsNot Nothing Then Throw New ArgumentException("A definition with this name already exists.")
            Dim d As New ExternalDefinition(m_Group) With {.Name = options.Name, .ParameterType = options.Type,
                .GUID = If(options.GUID = Guid.Empty, Guid.NewGuid(), options.GUID), .Visible = options.Visible,
                .UserModifiable = options.UserModifiable, .Description = options.Description}
            Items.Add(d)
            m_File.Save()
            Return d
        End Function

    End Class

    ''' <summary>How a parameter is attached to categories.</summary>
    Public MustInherit Class Binding
    End Class

    Public MustInherit Class ElementBinding
        Inherits Binding
        Friend Sub New(cats As CategorySet)
            Categories = cats
        End Sub
        Public Property Categories As CategorySet
    End Class

    Public Class InstanceBinding
        Inherits ElementBinding
        Public Sub New(categories As CategorySet)
            MyBase.New(categories)
        End Sub
    End Class

    ''' <summary>The document's parameter bindings: definition to categories.</summary>
    Public Class BindingMap
        Friend ReadOnly Items As New Dictionary(Of Definition, ElementBinding)

        ''' <summary>Binds the definition; False when it is bound already.</summary>
        Public Function Insert(key As Definition, item As Binding) As Boolean
            If Items.Keys.Any(Function(d) d.Name = key.Name) Then Return False
            Items(key) = CType(item, ElementBinding)
            Return True
        End Function
    End Class

End Namespace
