Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    Friend Partial Module Resources
        
        Friend ReadOnly Property SortByWireNumber() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SortByWireNumber", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SortDescending() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SortDescending", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SortExteriorElement() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SortExteriorElement", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SortInteriorElement() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SortInteriorElement", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SpaceHorizontally() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SpaceHorizontally", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SpaceVertically() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SpaceVertically", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SpecifyPosition() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SpecifyPosition", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SpliceLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SpliceLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SpliceSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SpliceSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Spline() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Spline", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SplitJunction() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SplitJunction", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SplitListBlock() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SplitListBlock", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SplitStack() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SplitStack", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SplitTerminalStrip() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SplitTerminalStrip", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SpreadWires() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SpreadWires", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StackedTerminalView() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StackedTerminalView", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StackTerminals() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StackTerminals", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StandardTBCoordinates() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StandardTBCoordinates", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StandardTitleBlockCoordinates() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StandardTitleBlockCoordinates", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StartHere() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StartHere", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StatusBarBackGround() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StatusBarBackGround", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StoreConfiguration() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StoreConfiguration", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StoreConfigurationLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StoreConfigurationLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StoredConfigurationLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StoredConfigurationLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StoredConfigurationSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StoredConfigurationSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StoredOptionLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StoredOptionLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StoredOptionSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StoredOptionSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property StretchConnections() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StretchConnections", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SubAssemblyParts() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SubAssemblyParts", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SubSchematicLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SubSchematicLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SubSchematicSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SubSchematicSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SuperHero() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SuperHero", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SwapCableWires() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SwapCableWires", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SwapConnectorPins() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SwapConnectorPins", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SymbolsOnAxis() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SymbolsOnAxis", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SystemLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SystemLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property SystemSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SystemSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TableOfContent() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TableOfContent", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalBridgeSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalBridgeSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalJunctionlList() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalJunctionlList", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalLevelLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalLevelLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalLevelSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalLevelSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalList() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalList", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalSeparatorLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalSeparatorLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalSeparatorSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalSeparatorSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalStripGroupMarkerSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalStripGroupMarkerSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalStripLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalStripLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalStripLayout() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalStripLayout", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalStripSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalStripSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TerminalStripsThumbnail() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TerminalStripsThumbnail", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TermnalsPerChannels() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TermnalsPerChannels", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TestDataExport() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TestDataExport", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TestDataImport() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TestDataImport", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Text() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Text", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TextBold() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TextBold", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TextItalic() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TextItalic", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TextLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TextLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TextStrikethrough() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TextStrikethrough", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TextTemplate() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TextTemplate", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TextTemplateSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TextTemplateSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TextUnderlined() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TextUnderlined", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ThawID() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ThawID", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ThreeConnectionPointChanel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ThreeConnectionPointChanel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ThreeConnectionPointChanelV2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ThreeConnectionPointChanelV2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TimeMachineLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TimeMachineLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TimeMachineSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TimeMachineSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TimeMachineStoredFile() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TimeMachineStoredFile", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TitleBlock() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TitleBlock", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TitleBlockCoordinatesReferenceText() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TitleBlockCoordinatesReferenceText", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TitleBlockCoordinatesReferenceTextLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TitleBlockCoordinatesReferenceTextLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TitleBlockInfo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TitleBlockInfo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TitleBlockLowerLeft() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TitleBlockLowerLeft", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TitleBlockLowerRight() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TitleBlockLowerRight", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TitleBlockTopLeft() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TitleBlockTopLeft", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TitleBlockTopRight() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TitleBlockTopRight", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ToImplementInHarness() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ToImplementInHarness", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TopCommon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TopCommon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TopGenericPLCTerminal() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TopGenericPLCTerminal", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TransferOnOtherLayout() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TransferOnOtherLayout", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property TreeViewQueryLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TreeViewQueryLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Tutorial() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Tutorial", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Tutorials() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Tutorials", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TwistedGroupSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TwistedGroupSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TwoBlocksPerModule() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TwoBlocksPerModule", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TwoConnectionPointChanel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TwoConnectionPointChanel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TwoConnectionPointChanelV2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TwoConnectionPointChanelV2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UlinkedOPR() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UlinkedOPR", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnassignedIO() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UnassignedIO", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnassignFromLocation() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UnassignFromLocation", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnassignFunction() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UnassignFunction", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Undo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Undo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnLink() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UnLink", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnlinkedOPRList() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UnlinkedOPRList", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnlinkFunction() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UnlinkFunction", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnStackTerminals() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UnStackTerminals", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnterminatedWireSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UnterminatedWireSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnusedIOs() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UnusedIOs", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UpgradeEnvirnmentStructure() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UpgradeEnvirnmentStructure", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UserInputLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UserInputLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UsingPLCThumbnail() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UsingPLCThumbnail", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property VBOPR() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VBOPR", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property VerticalDimension() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VerticalDimension", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property VerticalScrollBarSliderBackGround() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VerticalScrollBarSliderBackGround", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property VideoIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VideoIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ViewIconDark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ViewIconDark", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ViewIconPale() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ViewIconPale", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
