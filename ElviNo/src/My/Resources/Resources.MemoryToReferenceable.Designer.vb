Namespace My.Resources

    Partial Friend Module Resources

        Friend ReadOnly Property MemoryClean() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MemoryClean", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MergeClasses() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MergeClasses", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MergeLocations() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MergeLocations", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MergeTerminals() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MergeTerminals", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MessageIDs() As String
            Get
                Return ResourceManager.GetString("MessageIDs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MiddleSection() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MiddleSection", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MinimizeIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MinimizeIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MonochromePrinting() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MonochromePrinting", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MouseCursor() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MouseCursor", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MoveLeft() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MoveLeft", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MoveRight() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MoveRight", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MoveTerminalToPosition() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MoveTerminalToPosition", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MultiCoreCableJunction() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MultiCoreCableJunction", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MulticoreCableThumbnail() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MulticoreCableThumbnail", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Navigate() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Navigate", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NetBranchLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NetBranchLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NetBranchSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NetBranchSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NetList() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NetList", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NewExplorerView() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NewExplorerView", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NewSheetSize() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NewSheetSize", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NextTab() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NextTab", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NOContact() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NOContact", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NoPreview() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NoPreview", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NormalWindowStateIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NormalWindowStateIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Numbering() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Numbering", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NumberingFormatLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NumberingFormatLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NumbersOnAxis() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NumbersOnAxis", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OK() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OK", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OneBlockPerModule() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OneBlockPerModule", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OneConnectionPointChanel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OneConnectionPointChanel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OneConnectionPointChanelV2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OneConnectionPointChanelV2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OnLineCatalogue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OnLineCatalogue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenBlock() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenBlock", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenBlock2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenBlock2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenClass() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenClass", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenComponent() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenComponent", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenConfigurationLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenConfigurationLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenDrive() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenDrive", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenEnvironment() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenEnvironment", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenFile() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenFile", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenLibrary() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenLibrary", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenPLCModule() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenPLCModule", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenProject() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenProject", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenSystem() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenSystem", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpenView() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenView", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OPR() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OPR", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OptionIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OptionIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OptionIconLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OptionIconLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OptionSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OptionSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OptionsToVariants() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OptionsToVariants", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OptionTree() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OptionTree", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Organise() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Organise", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OrIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OrIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OrientedConnections() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OrientedConnections", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OrientedConnectionsSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OrientedConnectionsSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Package() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Package", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PanelLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PanelLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PartialLayout() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PartialLayout", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PartsListLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PartsListLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PasteIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PasteIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PasteWithOptionsIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PasteWithOptionsIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PhantomDrawings() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PhantomDrawings", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PinOutBlock() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PinOutBlock", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PinOutBlock2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PinOutBlock2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PinOutBlockToInsert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PinOutBlockToInsert", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PinOutTableBlock() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PinOutTableBlock", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PinOutTableLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PinOutTableLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PlayIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PlayIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PLCLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PLCLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PLCModuleLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PLCModuleLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PLCModuleSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PLCModuleSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PLCSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PLCSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Polyline() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Polyline", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PortraitOrientaton() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PortraitOrientaton", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Position() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Position", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PotentialPortsSideA() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PotentialPortsSideA", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PotentialPortsSideB() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PotentialPortsSideB", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PreOrganiseTerminalStrip() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PreOrganiseTerminalStrip", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PreviousTab() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PreviousTab", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PrintDocument() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PrintDocument", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PrintPage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PrintPage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PrintPreview() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PrintPreview", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ProcessCabling() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ProcessCabling", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ProcessQueries() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ProcessQueries", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ProcessWiringLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ProcessWiringLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ProjectLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ProjectLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ProjectSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ProjectSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Prompts() As String
            Get
                Return ResourceManager.GetString("Prompts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Properties() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Properties", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PropertyDefinitions() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PropertyDefinitions", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property QueryCell() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QueryCell", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property QueryDoc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QueryDoc", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property QuestionIconSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QuestionIconSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property QuickSetupBackground() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QuickSetupBackground", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property QuickSetupLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QuickSetupLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property QuickSetupStartImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QuickSetupStartImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property QuickTourIcon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QuickTourIcon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property QuickTourIcon1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("QuickTourIcon1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RadioButtoncheckedBlue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RadioButtoncheckedBlue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RadioButtoncheckedGreen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RadioButtoncheckedGreen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RadioButtoncheckedOrange() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RadioButtoncheckedOrange", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RadioButtonExcludeBlue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RadioButtonExcludeBlue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RadioButtonExcludeRed() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RadioButtonExcludeRed", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RadioButtonUnchecked() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RadioButtonUnchecked", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RailJustifyLeft() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RailJustifyLeft", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RailJustifyRight() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RailJustifyRight", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RailLarge() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RailLarge", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RailSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RailSmall", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Rectangle() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Rectangle", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Redo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Redo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ReferenceableClasses() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ReferenceableClasses", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
