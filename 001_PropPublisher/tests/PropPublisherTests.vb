Imports System.IO
Imports System.Xml.Serialization
Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports Xunit

''' <summary>
''' Each test writes the add-in's settings, then plays the host: connect, open, save.
''' </summary>
Public Class PropPublisherTests
    ''' <summary>
    ''' The materials passed here are the ones the material test expects to be applied;
    ''' "Unobtainium" is deliberately not among them.
    ''' </summary>
    Private ReadOnly App As New Application("Steel", "Aluminium")
    ''' <summary>
    ''' The add-in is created directly instead of through CreateObject, and it reads its settings
    ''' only when Connect calls OnConnection.
    ''' </summary>
    Private ReadOnly AddIn As New Global.PropPublisher.PropPublisher

    ''' <summary>
    ''' An empty key makes the rule run unconditionally, as the "Always" checks show.
    ''' </summary>
    Private Shared Function Map(ByVal key As String, ByVal mapping As String, Optional ByVal noDialog As Boolean = False) As PropertyMapping
        Return New PropertyMapping With {.KeyProperty = key, .Mapping = mapping, .NoDialogWhenKeyMatch = noDialog}
    End Function

    Private Sub Connect(ByVal ParamArray mappings As PropertyMapping())
        Dim options As New MyProgramOptions
        options.GlobalConfigMain.EnablePropertyMapping = True
        options.GlobalConfigExtended.MaterialEmptyTexts = "None"
        options.GlobalConfigExtended.PropertyMappings.AddRange(mappings)
        ' This must be the same path that OnConnection builds, the folder of the add-in's
        ' assembly, or the add-in would read stale settings.
        Dim settingsFile As String = Path.Combine(Path.GetDirectoryName(GetType(Global.PropPublisher.PropPublisher).Assembly.Location), "PropPublisherSettings.xml")
        Using writer As New StreamWriter(settingsFile)
            Call New XmlSerializer(GetType(MyProgramOptions)).Serialize(writer, options)
        End Using
        ' Connecting comes after the file is written because OnConnection deserializes it then;
        ' calling Connect again replaces the previous settings.
        AddIn.OnConnection(App)
    End Sub

    ''' <summary>
    ''' Fills Custom from name/value pairs, opens the document and saves it.
    ''' </summary>
    Private Function OpenAndSave(ByVal document As SolidEdgeDocument, ByVal ParamArray customNamesAndValues As String()) As SolidEdgeDocument
        ' Arguments are read as name, value pairs, so the array must hold an even count.
        For i As Integer = 0 To customNamesAndValues.Length - 1 Step 2
            document.Properties.Item("Custom").Add(customNamesAndValues(i), customNamesAndValues(i + 1))
        Next
        ' Opening first lets the add-in register the document before the save that applies the
        ' mappings.
        App.Open(document)
        document.Save()
        Return document
    End Function

    ''' <summary>
    ''' Nothing here means the property was never written, which is how tests check that a mapping
    ''' did not run.
    ''' </summary>
    Private Shared Function Custom(ByVal document As SolidEdgeDocument, ByVal name As String) As Object
        Dim prop As [Property] = document.Properties.Item("Custom").Item(name)
        Return If(prop Is Nothing, Nothing, prop.Value)
    End Function

    <Fact>
    Public Sub SaveFillsTemplatesAndWritesOnlyChangedValues()
        ' With Project "P1" and Document Number "4711", Title becomes "P1-4711"; "Keep" has an
        ' unresolvable placeholder and stays "old"; (STDP1) and (STDP2) split "DIN 912 - M8x20" at
        ' " - " into "DIN 912" and "M8x20".
        Connect(Map("", "SummaryInformation|Title:<Project>-<ProjectInformation|Document Number>"),
                Map("", "Keep:<Project> <Unknown>"),
                Map("", "Norm:<(STDP1)Custom|Standard>"),
                Map("", "Size:<(STDP2)Custom|Standard>"),
                Map("", "Spaced:<Spaced>"),
                Map("", "Plain:<(STDP1)Custom|Project>"))
        Dim part As New PartDocument(App, "Templates.par")
        part.Properties.Item("ProjectInformation").Item("Document Number").Value = "4711"

        OpenAndSave(part, "Project", "P1", "Keep", "old", "Standard", "DIN 912 - M8x20", "Spaced", " v ")

        Assert.Equal("P1-4711", part.Properties.Item("SummaryInformation").Item("Title").Value)
        Assert.Equal("old", Custom(part, "Keep"))
        Assert.Equal("DIN 912", Custom(part, "Norm"))
        Assert.Equal("M8x20", Custom(part, "Size"))
        ' Without a "-", (STDP1) keeps the whole value.
        Assert.Equal("P1", Custom(part, "Plain"))
        ' Written values are trimmed, so an untrimmed value shows that nothing was written.
        Assert.Equal(" v ", Custom(part, "Spaced"))
    End Sub

    <Fact>
    Public Sub KeySyntaxDecidesWhichMappingsRun()
        ' "!" negates a key, a third part compares the value, and "{==}" compares two properties:
        ' A and B are both "x" while C is "y", so AisB runs and AisC does not. A bare "!" runs
        ' nothing, and ":1" must simply not fail.
        Connect(Map("", "Always:1"),
                Map("Project", "HasProject:1"),
                Map("!Missing", "NoMissing:1"),
                Map("!Project", "NotProject:1"),
                Map("ProjectInformation|Revision", "HasRevision:1"),
                Map("Custom|Status|Released", "Released:1"),
                Map("Custom|Status|Draft", "Draft:1"),
                Map("!Custom|Status|Draft", "NotDraft:1"),
                Map("Custom|A|{==}|B", "AisB:1"),
                Map("Custom|A|{==}|Custom|C", "AisC:1"),
                Map("!", "Bang:1"),
                Map("", ":1"))

        Dim part As SolidEdgeDocument = OpenAndSave(New PartDocument(App, "Keys.par"), "Project", "P1", "Status", "Released", "A", "x", "B", "x", "C", "y")

        For Each name As String In {"Always", "HasProject", "NoMissing", "HasRevision", "Released", "NotDraft", "AisB"}
            Assert.Equal("1", Custom(part, name))
        Next
        For Each name As String In {"NotProject", "Draft", "AisC", "Bang"}
            Assert.Null(Custom(part, name))
        Next
    End Sub

    <Fact>
    Public Sub ReconnectingWithoutMappingsMapsNothing()
        Connect(Map("", "Always:1"))
        ' The empty second connection must leave no trace of the first mapping list.
        Connect()
        Assert.Null(Custom(OpenAndSave(New PartDocument(App, "NoMappings.par")), "Always"))
    End Sub

    <Fact>
    Public Sub MaterialDestinationAppliesTableMaterialsAndEmptyTextsOnly()
        ' The mapping's destination is the material itself, filled from the MaterialName property.
        Connect(Map("MaterialName", "MechanicalModeling|Material:<MaterialName>"))

        Assert.Equal("Steel", OpenAndSave(New PartDocument(App, "Steel.par"), "MaterialName", "Steel").Material)
        ' An empty text is not in the material table; it goes to the global parameter.
        Assert.Equal("None", OpenAndSave(New SheetMetalDocument(App, "None.psm"), "MaterialName", "None").Material)
        ' A name that is neither a table material nor an empty text leaves Material unset.
        Assert.Null(OpenAndSave(New PartDocument(App, "Unknown.par"), "MaterialName", "Unobtainium").Material)
    End Sub

    <Fact>
    Public Sub MaterialIsMappedWhenAPartOpensAndSkippedForADraft()
        Connect(Map("", "MechanicalModeling|Material:Aluminium"))
        Dim part As New PartDocument(App, "Open.par")
        ' Only the open happens here, with no save, so the material must be set by the open alone.
        App.Open(part)
        Assert.Equal("Aluminium", part.Material)

        App.Open(New DraftDocument(0.42, 0.297, App, "Open.dft"))
        ' The whole log is read, so this message must be the last line this open appended.
        Assert.EndsWith("No Mapping Material in Open.dft" & Environment.NewLine, File.ReadAllText(Global.PropPublisher.g_Logging.LogFile))
    End Sub

    <Fact>
    Public Sub NoDialogIsWishedOnlyWhenAKeyWithNoDialogWasFound()
        ' The first rule, flagged noDialog, has a key that only the second document satisfies.
        Connect(Map("Released", "Note:1", noDialog:=True), Map("", "Always:1"))

        OpenAndSave(New PartDocument(App, "Draft.par"))
        ' "Released" is absent here, so the no-dialog key is not found and the dialog is still
        ' wished.
        Assert.True(Global.PropPublisher.UserDialogWished())

        OpenAndSave(New PartDocument(App, "Released.par"), "Released", "yes")
        Assert.False(Global.PropPublisher.UserDialogWished())
    End Sub
End Class
