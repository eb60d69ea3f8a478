' Stands in for ArcObjects' namespace ESRI.ArcGIS.ArcMapUI, written from this project's calls:
' the ArcMap application and document interfaces a host implements, and the document events.
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.ArcMapUI

    ''' <summary>Dialogs of ArcMap that IApplication.ShowDialog opens.</summary>
    Public Enum esriMxDlgIDs
        esriMxDlgPageSetup = 0
    End Enum

    Public Interface IMxApplication
        ReadOnly Property SelectionEnvironment As ISelectionEnvironment
    End Interface

    Public Interface IMxApplication2
        Inherits IMxApplication
    End Interface

    Public Interface IContentsView
        Property SelectedItem As Object
        Sub AddToSelectedItems(item As Object)
    End Interface

    Public Interface IMxDocument
        Property ActiveView As IActiveView
        ReadOnly Property ActivatedView As IActiveView
        ReadOnly Property FocusMap As IMap
        ReadOnly Property Maps As IMaps
        ReadOnly Property SelectedItem As Object
        Property CurrentContentsView As IContentsView
        ReadOnly Property ContentsView(index As Integer) As IContentsView
        ReadOnly Property ContentsViewCount As Integer
        Property RelativePaths As Boolean
        Sub UpdateContents()
    End Interface

    Public Delegate Sub IDocumentEvents_NewDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_OpenDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_CloseDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_BeforeCloseDocumentEventHandler()

    Public Interface IDocumentEvents_Event
        Event NewDocument As IDocumentEvents_NewDocumentEventHandler
        Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler
        Event CloseDocument As IDocumentEvents_CloseDocumentEventHandler
        Event BeforeCloseDocument As IDocumentEvents_BeforeCloseDocumentEventHandler
    End Interface

    ''' <summary>The ArcMap document as one object: its interface and its events.</summary>
    Public Interface MxDocument
        Inherits IMxDocument, IDocumentEvents_Event
    End Interface

End Namespace
