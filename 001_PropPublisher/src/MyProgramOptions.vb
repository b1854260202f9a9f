''' <summary>
''' The add-in's settings, read with XmlSerializer from PropPublisherSettings.xml beside the
''' add-in.
''' </summary>
Public Class MyProgramOptions
    Public GlobalConfigMain As New GlobalConfigMain
    Public GlobalConfigExtended As New GlobalConfigExtended
End Class

Public Class GlobalConfigMain
    Public EnableDialog As Boolean
    Public EnablePropertyMapping As Boolean
End Class

Public Class GlobalConfigExtended
    Public PropertyMappings As New List(Of PropertyMapping)
    ''' <summary>
    ''' Material names that stand for no material, in one text.
    ''' </summary>
    Public MaterialEmptyTexts As String = ""
    Public StandardUsername As String = ""
    Public User As New List(Of UserTranslation)
End Class

''' <summary>
''' One mapping rule; GetConfiguration describes the syntax of both texts.
''' </summary>
Public Class PropertyMapping
    Public KeyProperty As String = ""
    Public Mapping As String = ""
    Public NoDialogWhenKeyMatch As Boolean
End Class

Public Class UserTranslation
    Public FromUserName As String
    Public ToUserName As String

    Public Overrides Function ToString() As String
        Return "<" & FromUserName & "> by <" & ToUserName & ">"
    End Function
End Class
