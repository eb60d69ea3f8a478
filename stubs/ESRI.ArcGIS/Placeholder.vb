' Stands in for ArcObjects (ESRI.ArcGIS): namespaces are filled as ArcMapClassGeODin uses them.
Namespace ESRI.ArcGIS.esriSystem
End Namespace
