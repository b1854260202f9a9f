Imports SolidEdgeFramework_VALRETIA

Namespace Global.VALRETIA.SolidEdge.Basic
    ''' <summary>
    ''' Reads and writes document properties by collection (property set) and name, both matched
    ''' without regard to case.
    ''' </summary>
    Public Class SEProperties
        ''' <returns>The value as text, Nothing when the collection or the property does not exist.</returns>
        Public Shared Function GetDocPropertyByName(ByVal document As Object, ByVal collection As String, ByVal name As String) As String
            Dim prop As [Property] = FindProperty(FindCollection(document, collection), name)
            If prop Is Nothing Then Return Nothing
            Return Convert.ToString(prop.Value)
        End Function

        ''' <summary>
        ''' Sets the value. A missing property is added in Custom; elsewhere it can't be set.
        ''' </summary>
        Public Shared Function SetDocPropertyByName(ByVal document As Object, ByVal collection As String, ByVal name As String, ByVal value As String) As Boolean
            Dim props As Properties = FindCollection(document, collection)
            If props Is Nothing Then Return False
            Dim prop As [Property] = FindProperty(props, name)
            If prop IsNot Nothing Then
                prop.Value = value
            ElseIf String.Equals(props.Name, "Custom", StringComparison.OrdinalIgnoreCase) Then
                props.Add(name, value)
            Else
                Return False
            End If
            Return True
        End Function

        Private Shared Function FindCollection(ByVal document As Object, ByVal collection As String) As Properties
            For Each props As Properties In CType(document, SolidEdgeDocument).Properties
                If String.Equals(props.Name, collection, StringComparison.OrdinalIgnoreCase) Then Return props
            Next
            Return Nothing
        End Function

        Private Shared Function FindProperty(ByVal props As Properties, ByVal name As String) As [Property]
            If props IsNot Nothing Then
                For Each prop As [Property] In props
                    If String.Equals(prop.Name, name, StringComparison.OrdinalIgnoreCase) Then Return prop
                Next
            End If
            Return Nothing
        End Function
    End Class
End Namespace
