Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgePart_VALRETIA

''' <summary>
''' Plays Solid Edge for the PropPublisher add-in: creates the add-in from its class name,
''' connects it, opens and saves a part, and prints the part before and after.
''' </summary>
Module Program
    Sub Main()
        Dim app As New Application("Steel", "Aluminium", "Brass")
        Dim addIn As ISolidEdgeAddIn = CType(CreateObject("PropPublisher.PropPublisher"), ISolidEdgeAddIn)
        addIn.OnConnection(app)

        Dim part As New PartDocument(app, "Bracket.par")
        Dim custom As Properties = part.Properties.Item("Custom")
        custom.Add("Project", "P-100")
        custom.Add("MaterialName", "Steel")
        custom.Add("Status", "Released")
        custom.Add("Standard", "DIN 912 - M8x20")
        part.Properties.Item("ProjectInformation").Item("Document Number").Value = "4711"
        part.Properties.Item("SummaryInformation").Item("Author").Value = "jdoe"

        Show("Before open", part)
        app.Open(part)
        part.Save()
        Show("After save", part)
        addIn.OnDisconnection()
        Console.WriteLine("Log: " & Global.PropPublisher.g_Logging.LogFile)
    End Sub

    Private Sub Show(ByVal title As String, ByVal document As SolidEdgeDocument)
        Console.WriteLine("{0}: {1}, material <{2}>", title, document.Name, document.Material)
        For Each props As Properties In document.Properties
            For Each prop As [Property] In props
                Console.WriteLine("  {0}|{1} = ""{2}""", props.Name, prop.Name, prop.Value)
            Next
        Next
    End Sub
End Module
