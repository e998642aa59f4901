''' <summary>
''' Backing fields of VeltaNoObject. _ChildConfigurationToolsId is saved with the object; the
''' others are caches or session-wide state.
''' </summary>
Partial Public Class VeltaNoObject

    ''' <summary>The valid children in sequence order; Nothing until listed.</summary>
    Protected _CashedChildren As VeltaNoDictionary
    Private _CashedSettings As VeltaNoDictionary
    ''' <summary>ID of the child configuration tools, kept between LoadFromStream and ProcessReferencesAfterLoad.</summary>
    Private _ChildConfigurationToolsId As String
    Protected _DefaultQuery As VeltaNoExplorerQuery
    Private _RootObjectList As VeltaNoDictionary
    Private _LoadedInstances As HashSet(Of String)

    ''' <summary>
    ''' The objects a query went through before reaching its results, reset when the outermost
    ''' query starts.
    ''' </summary>
    Public Shared QueryIntermediaryObjects As New VeltaNoDictionary

End Class
