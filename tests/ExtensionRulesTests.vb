Imports ArcMapClassGeODin.TELVIRIX
Imports Drametix.GeODinXtn.DCL
Imports ESRI.ArcGIS.Geometry
Imports Xunit

''' <summary>
''' Rules the extension's jobs rest on: resource texts with their placeholders, spatial
''' reference comparison.
''' </summary>
<Collection("Host")>
Public Class ExtensionRulesTests

    ''' <summary>
    ''' Shared fixture of the "Host" collection, giving access to the loaded extension.
    ''' </summary>
    Private ReadOnly Host As HostFixture

    Public Sub New(Host As HostFixture)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub GetResTermFillsLineBreakAndCallerValuesAndMarksMissingKeys()
        Dim Xtn = Host.Extension
        ' Caller values fill the placeholders in order: "7" goes into the first and "lost" into
        ' the second.
        Assert.Equal("Error 7: lost", Xtn.GetResTerm("exc_eStringWithLabel", "7", "lost"))
        ' The line break is filled in along with the two caller values. A placeholder with no
        ' value to match, here {3}, stays in the text as written.
        Assert.Equal("x" & vbCrLf & "  - DEPTH: wrong type {3}", Xtn.GetResTerm("qryRequiredFieldChecker_ErrType", "x", "DEPTH"))
        ' An unknown key returns the key between "!!! " marks, and the extra value is ignored.
        Assert.Equal("!!! noSuchKey !!!", Xtn.GetResTerm("noSuchKey", "a"))
        Assert.Equal("", Xtn.GetResTerm(ExcCode.Zero, "a"))
        Assert.Equal("GeODin is not connected.", Xtn.GetResTerm(ExcCode.COM_GeODin_NotConnected))
        Assert.Equal("GeODin - COM-Server", Xtn.GetResTitle(, "COM-Server"))
    End Sub

    <Fact>
    Public Sub CompareSpatialReferencesByContentAndNothing()
        Dim Unknown1 = telvirixCommon.UnknownCoordinateSystem()
        Dim Unknown2 = telvirixCommon.UnknownCoordinateSystem()
        Dim GK3 As New ProjectedCoordinateSystem With {.Name = "DHDN_3_Degree_Gauss_Zone_3", .FactoryCode = 31467}
        ' Two unknown systems created separately compare as equal, so the comparison goes by
        ' content, not by reference.
        Assert.True(telvirixCommon.CompareSpatialReferences(Unknown1, Unknown2))
        Assert.True(telvirixCommon.CompareSpatialReferences(GK3, telvirixCommon.CloneMe(GK3)))
        Assert.False(telvirixCommon.CompareSpatialReferences(Unknown1, GK3))
        ' Nothing equals only Nothing; paired with a real system it gives False.
        Assert.False(telvirixCommon.CompareSpatialReferences(Nothing, GK3))
        Assert.True(telvirixCommon.CompareSpatialReferences(Nothing, Nothing))
    End Sub

End Class
