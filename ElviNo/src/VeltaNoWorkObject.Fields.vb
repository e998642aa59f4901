''' <summary>
''' Backing fields of VeltaNoWorkObject read and written by its pieces. _EnvironmentName and
''' _ClassID are saved and loaded with the object (SaveToFile/LoadFromStream); the others are
''' caches, cleared by ResetCashedValues.
''' </summary>
Partial Public Class VeltaNoWorkObject

    Protected _Environment As VeltaNoEnvironment
    Protected _EnvironmentName As String = ""
    Protected _ClassID As String

    Protected _CurrentLibrary As VeltaNoLibrary

    Protected _CashedImage As Image
    Protected _ImagedCashed As Boolean = False

    Protected _CashedDisplayed As Boolean
    Protected _CashedDisplayedPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    Protected _CashedIncludeInHarness As Boolean
    Protected _CashedIncludeInHarnessPropertyDefinition As VeltaNoPropertyDefinition = Nothing

    Protected _CashedAllSheets As List(Of VeltaNoObject)
    Protected _CashedAllFoldersAndSheets As List(Of VeltaNoObject)
    Protected _CashedGetAllSheetsIntermediaryObjects As List(Of VeltaNoObject)

    Protected _CashedChildrenIOs As VeltaNoDictionary
    Protected _CashedChildrenLocations As VeltaNoDictionary
    Protected _CashedAssociatedFunctions As VeltaNoDictionary
    Protected _CashedLinkedLoneConnectionPointBlocks As VeltaNoDictionary

    Protected _BomCashes As Dictionary(Of VeltaNoWorkObject, Dictionary(Of String, VeltaNoDictionary))
    Protected _CashedWireListByConnectedPorts As Dictionary(Of VeltaNoConnectionPort, VeltaNoDictionary)

End Class
