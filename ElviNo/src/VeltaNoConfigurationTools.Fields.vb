''' <summary>
''' IDs saved with the configuration tools (kept between LoadFromStream and
''' ProcessReferencesAfterLoad) and the revision that was current before the last change.
''' </summary>
Partial Public Class VeltaNoConfigurationTools

    Private _BaseLineOptionID As String
    Private _ConfigurationToolsParentIDs As List(Of String)
    Private _RevisionIDList As List(Of String)
    Private _PreviousCurrentRevision As VeltaNoRevision

End Class
