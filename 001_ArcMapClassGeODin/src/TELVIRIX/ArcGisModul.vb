Namespace TELVIRIX
Module ArcGisModul

    ''' <summary>
    ''' The ArcGIS version the extension runs against, read from the ArcObjects assembly.
    ''' </summary>
    Public Function GetArcGisLicenceInfo() As String
        Return String.Format("ArcGIS (Build {0})", GetType(ESRI.ArcGIS.Framework.IApplication).Assembly.GetName().Version)
    End Function

End Module
End Namespace
