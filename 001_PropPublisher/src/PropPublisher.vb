Imports System.IO
Imports System.Xml.Serialization
Imports SolidEdgeFramework_VALRETIA

''' <summary>
''' The add-in that Solid Edge loads. When connected it reads its settings from
''' PropPublisherSettings.xml beside it. It maps the material when a document opens and the
''' properties before a document is saved.
''' </summary>
Public Class PropPublisher
    Implements ISolidEdgeAddIn

    ''' <summary>
    ''' What the add-in knows of an open document.
    ''' </summary>
    Public Class DocumentChangeInfo
        Public MaterialDeleted As Boolean
    End Class

    ''' <summary>
    ''' The open documents, keyed by their lowercased FullName.
    ''' </summary>
    Public Shared DocumentChanges As New Dictionary(Of String, DocumentChangeInfo)

    Private WithEvents SEApplication As Application

    Public Sub OnConnection(ByVal application As Application) Implements ISolidEdgeAddIn.OnConnection
        SEApplication = application
        Dim settingsFile As String = Path.Combine(Path.GetDirectoryName(GetType(PropPublisher).Assembly.Location), "PropPublisherSettings.xml")
        Using reader As New StreamReader(settingsFile)
            GetConfiguration(CType(New XmlSerializer(GetType(MyProgramOptions)).Deserialize(reader), MyProgramOptions))
        End Using
    End Sub

    Public Sub OnDisconnection() Implements ISolidEdgeAddIn.OnDisconnection
        SEApplication = Nothing
    End Sub

    Private Sub SEApplication_AfterDocumentOpen(ByVal theDocument As Object) Handles SEApplication.AfterDocumentOpen
        Dim document As SolidEdgeDocument = CType(theDocument, SolidEdgeDocument)
        DocumentChanges(document.FullName.ToLower) = New DocumentChangeInfo
        If DoMaterialMappingAtOpen Then SetMaterialAtDocumentOpen(document)
    End Sub

    Private Sub SEApplication_BeforeDocumentSave(ByVal theDocument As Object) Handles SEApplication.BeforeDocumentSave
        SetMappedProperties(CType(theDocument, SolidEdgeDocument))
    End Sub
End Class
