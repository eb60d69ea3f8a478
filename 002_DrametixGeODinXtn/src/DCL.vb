Imports System.Reflection
Imports System.Linq
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Drametix.GeODinXtn.Data

''' <summary>
''' State holds the key names for connection state. Each property returns its own name, so
''' renaming a property also changes the stored key.
''' </summary>
Public Class DCL
    Public Class State

        ''' <summary>
        ''' Dynamic connection status
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property Veltavel_GeODinXtn_GeODin_IsConnected As String
            Get
                Return "Veltavel_GeODinXtn_GeODin_IsConnected"
            End Get
        End Property

        ''' <summary>
        ''' GeoJSON query enabled status
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property Veltavel_GeODinXtn_GeODin_SupportsGeoJSON As String
            Get
                Return "Veltavel_GeODinXtn_GeODin_SupportsGeoJSON"
            End Get
        End Property


    End Class

    ''' <summary>
    ''' These are fixed numeric module codes, so existing members must keep their values. The
    ''' sequence has gaps at 8 and 15.
    ''' </summary>
    Public Enum GeODinModul As Long
        ''' <summary> GeoDin ArcGIS Extension </summary>
        ArcGISExtension = 7
        ''' <summary> GeoDin Premium </summary>
        Premium = 9
        ''' <summary> GeoDin eGIS </summary>
        EGIS = 10
        ''' <summary> GeoDin Basis module</summary>
        Basis = 11
        ''' <summary> GeoDin module Logs </summary>
        Logs = 12
        ''' <summary> GeoDin module Site </summary>
        Site = 13
        ''' <summary> GeoDin module Labs </summary>
        Labs = 14
        ''' <summary> Special Exclusion for Drametix.GeODin.API </summary>
        ClientServer = 16
        ''' <summary> Special Exclusion for Drametix.GeODin.WFSSERVER </summary>
        ImageServer = 17
        ''' <summary> Special Exclusion for Drametix.GeODin.WFSSERVER </summary>
        PortalServer = 18
        ''' <summary> Special Exclusion for Licensing of Drametix.GeODin.API </summary>
        APILicense = 19
        ''' <summary> Special Exclusion for Licensing of Drametix.GeODin.WfsServer </summary>
        WFSLicense = 20

    End Enum

    ''' <summary>
    ''' Failed and Zero lie outside the COM range. Codes 1 to 255 are reserved for errors from
    ''' the COM interface, so a COM value v satisfies 1 &lt;= v &lt;= 255. Codes defined here
    ''' start at 256 so they never collide with COM codes. Min and Max are range bounds, not
    ''' single errors.
    ''' </summary>
    Public Enum ExcCode As Integer

        Failed = -1
        Zero = 0
        ''' <summary> Range of exceptions defined by GeODin COM Interface </summary>
        COM_GeODin_ExcVal_Min = 1
        ''' <summary> Range of exceptions defined by GeODin COM Interface </summary>
        COM_GeODin_ExcVal_Max = 255
        ''' <summary> GeODin Instance is not available for connections </summary>
        COM_GeODin_NotAvailable = 256
        ''' <summary> GeODin is not connectable </summary>
        COM_GeODin_NotConnectable = 257
        ''' <summary> GeODin is not available  </summary>
        COM_GeODin_NotConnected = 258
        ''' <summary> GeODin is not available  </summary>
        COM_GeODin_NotSelectable = 259
        ''' <summary> File is not available </summary>
        COM_GeoJSON_FileNotFound = 260
        ''' <summary> The query is not available present </summary>
        Query_NotAvailable = 261
        ''' <summary> The query is not unique </summary>
        Query_NotUnique = 262
        ''' <summary> The query is not executable </summary>
        Query_NotExecutable = 263
        ''' <summary> The query is not selectable </summary>
        Query_NotSelectable = 264
        ''' <summary> The table names in GeoDin schema do not correspond to the table names in the query Select FROM clause </summary>
        Query_SQL_SchemaError = 265
        ''' <summary> UI_Layer is not updatetable via COM</summary>
        UI_Layer_COM_NotUpdatable = 266
        ''' <summary> A GeODin exception value with its message as label </summary>
        eStringWithLabel = 267

    End Enum

End Class
