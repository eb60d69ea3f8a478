Imports System.Data.OleDb

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

Imports Drametix.GeODinXtn_Utility

Partial Public Class GeODinDockableWindow

End Class
