' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.ApplicationServices

    ''' <summary>The running host application.</summary>
    Public Class Application
        Public Sub New()
            Create = New Creation.Application()
        End Sub

        Public ReadOnly Property Create As Creation.Application
        Public ReadOnly Property VersionNumber As String = "2020"
        Public ReadOnly Property VersionBuild As String = "20190327_2315(x64)"
        Public Property Language As LanguageType = LanguageType.English_USA
        Public Property SharedParametersFilename As String = ""

        ''' <summary>The content libraries: the stand-in's Library folder beside this assembly's project.</summary>
        Public Function GetLibraryPaths() As IDictionary(Of String, String)
            Return New Dictionary(Of String, String) From {{"Imperial Library", LibraryFolder}}
        End Function

        ''' <summary>Folder "Library" next to RevitAPI.dll, else up the tree (stubs/RevitAPI/Library).</summary>
        Friend Shared ReadOnly Property LibraryFolder As String
            Get
                Dim d = IO.Path.GetDirectoryName(New Uri(GetType(Application).Assembly.CodeBase).LocalPath)
                While d IsNot Nothing
                    If IO.Directory.Exists(IO.Path.Combine(d, "Library")) Then Return IO.Path.Combine(d, "Library")
                    If IO.Directory.Exists(IO.Path.Combine(d, "stubs", "RevitAPI", "Library")) Then Return IO.Path.Combine(d, "stubs", "RevitAPI", "Library")
                    d = IO.Path.GetDirectoryName(d)
                End While
                Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Library")
            End Get
        End Property

        ''' <summary>The shared parameter file, or Nothing when no existing file is set.</summary>
        Public Function OpenSharedParameterFile() As DefinitionFile
            If String.IsNullOrEmpty(SharedParametersFilename) OrElse Not IO.File.Exists(SharedParametersFilename) Then Return Nothing
            Return New DefinitionFile(SharedParametersFilename)
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.UI

    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    ''' <summary>A command the host runs.</summary>
    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Class ExternalCommandData
        Public Sub New(application As UIApplication)
            Me.Application = application
        End Sub
        Public ReadOnly Property Application As UIApplication
    End Class

    ''' <summary>The host application with its open document.</summary>
    Public Class UIApplication
        Public Sub New(document As Document)
            Application = If(document.Application, New ApplicationServices.Application())
            document.Application = Application
            ActiveUIDocument = New UIDocument(document)
        End Sub

        Public ReadOnly Property Application As ApplicationServices.Application
        Public ReadOnly Property ActiveUIDocument As UIDocument
    End Class

    Public Class UIDocument
        Public Sub New(document As Document)
            Me.Document = document
            Selection = New Selection.Selection()
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property Selection As Selection.Selection
    End Class

End Namespace

Namespace Autodesk.Revit.UI.Selection

    ''' <summary>What the user has selected (set by the host program).</summary>
    Public Class Selection
        Private m_Ids As New List(Of ElementId)

        Public Function GetElementIds() As ICollection(Of ElementId)
            Return m_Ids.ToList()
        End Function

        Public Sub SetElementIds(elementIds As ICollection(Of ElementId))
            m_Ids = elementIds.ToList()
        End Sub
    End Class

End Namespace
