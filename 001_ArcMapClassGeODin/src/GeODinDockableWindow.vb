' Declares a Windows Forms user control that COM clients such as ArcMap create through its ProgId
' as a dockable window.
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices

''' <summary>
''' ComClass takes its GUIDs in the order class ID, interface ID and events ID.
''' </summary>
<ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9"), _
 ProgId("ArcMapClassGeODin.GeODinDockableWindow")> _
Public Class GeODinDockableWindow
    Inherits UserControl
    Implements IDockableWindowDef
    Implements IDockableWindowImageDef
    Implements IXtnExplorer

End Class
