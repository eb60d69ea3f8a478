Imports Microsoft.VisualBasic.ComClassAttribute
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports log4net

Imports ActiveDatabaseSoftware.ActiveQueryBuilder

Imports System.Data.OleDb
Imports Drametix.GeODinXtn_Utility
Imports Drametix.GeODinXtn


<Microsoft.VisualBasic.ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9"), _
 System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.GeODinDockableWindow")> _
Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef, ESRI.ArcGIS.Framework.IDockableWindowImageDef
    Implements IXtnExplorer

End Class
