''' <summary>
''' The property dialog's module: the destinations of the mappings are its fields. No dialog
''' window is part of this add-in.
''' </summary>
Friend Module SE_AskProperties
    Private ReadOnly DialogFields As New List(Of String)

    ''' <summary>
    ''' Set when the dialog was confirmed; the mappings then run again before anything is saved.
    ''' </summary>
    Public DoDialog As Boolean

    ''' <summary>
    ''' Registers a destination as a dialog field and returns its index, one index per destination.
    ''' </summary>
    Public Function SetPropDialogIndex(ByVal collection As String, ByVal propertyName As String, ByVal mapIndex As Integer) As Integer
        Dim key As String = CProperty.Key(collection, propertyName)
        If Not DialogFields.Contains(key) Then DialogFields.Add(key)
        Return DialogFields.IndexOf(key)
    End Function
End Module
