' Holds a survey project's name, coordinate reference system and base folder, and derives the
' project's working folders and config file paths from them. Each derived path is ProjectPath, a
' backslash, Name, then a fixed subfolder or file name, so changing either property moves every
' path. The project can be written to an XML document holding the name and projection, and rebuilt
' from one by the XDocument constructors. The base folder is not written to the XML, so only the
' constructor taking BaseFolder restores it.
Imports JakDatum

Public Class NavProject
    Public Property Name As String
    Public Property ProjectCRS As Projections
    ''' <summary>
    ''' Subfolders and config files live one level below this, in a folder named after the project.
    ''' </summary>
    Public Property ProjectPath As String 'path to project file = Project Folder
    Public ReadOnly Property TrackFolder() As String
        Get
            ' With ProjectPath "C:\Data" and Name "Survey" this gives "C:\Data\Survey\Tracks".
            Return ProjectPath & "\" & Name & "\Tracks"
        End Get
    End Property
    Public ReadOnly Property RouteFolder() As String
        Get
            Return ProjectPath & "\" & Name & "\Routes"
        End Get
    End Property
    Public ReadOnly Property DtmFolder() As String
        Get
            Return ProjectPath & "\" & Name & "\DTMs"
        End Get
    End Property
    Public ReadOnly Property ExportFolder() As String
        Get
            Return ProjectPath & "\" & Name & "\Exports"
        End Get
    End Property
    Public ReadOnly Property PlotStyleFile() As String
        Get
            Return ProjectPath & "\" & Name & "\style.cfg"
        End Get
    End Property
    Public ReadOnly Property P190HeaderFile() As String
        Get
            Return ProjectPath & "\" & Name & "\P190Header.cfg"
        End Get
    End Property
    Public Sub New()
        Name = "New Project"
        ' The default CRS is a pseudo-Mercator projection built on a default ellipsoid with zero
        ' parameters.
        ProjectCRS = New ProjMercatorPseudo(New Ellipsoid(), "Default", "DEFAULT", 0, 0, 0)
        ProjectPath = ""
    End Sub
    Public Function ToXmlDocument() As Xml.Linq.XDocument
        Dim doc As XDocument = New XDocument()
        Dim rootElement As XElement = New XElement("NavProject")
        rootElement.Add(New XElement("Name", Name))
        ' The constructors read the CRS back from a child element named "Projection".
        rootElement.Add(ProjectCRS.ToXml)

        doc.Add(rootElement)
        doc.Declaration = New XDeclaration("1.0", "UTF-8", "yes")

        Return doc
    End Function
    Public Sub New(ByVal ProjectFile As XDocument)
        Dim rootElement As XElement = ProjectFile.Root
        ' Each field is read in its own Try, so a missing Name leaves Name unset without blocking
        ' the projection read.
        Try
            Name = rootElement.Element("Name").Value
        Catch ex As Exception
        End Try

        Try
            ' If the element is missing or cannot be parsed, ProjectCRS stays Nothing rather than
            ' taking the default.
            ProjectCRS = Projections.FromXml(rootElement.Element("Projection"))
        Catch ex As Exception
        End Try
    End Sub
    Public Sub New(ByVal ProjectFile As XDocument, BaseFolder As String)
        Dim rootElement As XElement = ProjectFile.Root
        Try
            Name = rootElement.Element("Name").Value
        Catch ex As Exception
        End Try

        Try
            ProjectCRS = Projections.FromXml(rootElement.Element("Projection"))
        Catch ex As Exception
        End Try

        ' This is the only load path that sets the folder the derived paths are built from.
        ProjectPath = BaseFolder
    End Sub
End Class
