Imports ESRI.ArcGIS.Framework
Imports Drametix.GeODinXtn

''' <summary>
''' Dockable window add-in. The user interface that makes up the dockable
''' window is declared in the designer part.
''' </summary>
<ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9"),
 Runtime.InteropServices.ProgId("ArcMapClassGeODin.GeODinDockableWindow")>
Partial Public Class GeODinDockableWindow
    Implements IDockableWindowDef
    Implements IDockableWindowImageDef
    Implements IXtnExplorer

End Class
